' Rebuilds a train and its nearby carriages as freshly spawned vehicles, which can optionally be
' linked into one convoy. ArrangeConvoy snapshots each live, visible carriage into a Route and
' deletes every train in the world. It then respawns each snapshot with its paint, seated peds and
' velocity, and records the new vehicles in the shared lists. Handles in _indexHistory stop the
' same train, or a vehicle this code respawned, from being processed twice. Every step swallows
' its own exceptions, so a failed carriage is skipped rather than aborting the rebuild.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
Partial Public Class NativeBridge
    Partial Public Class CallSiteCache


        ''' <summary>
        ''' Cleared and refilled on each call with the live train vehicles found within 200 units of
        ''' the train being arranged.
        ''' </summary>
        Dim _pendingVehicles As List(Of Vehicle)
        ''' <summary>
        ''' Handles already arranged, covering both the original train and every respawned vehicle,
        ''' so later calls on them return at once.
        ''' </summary>
        Dim _indexHistory As List(Of Integer)

        ''' <summary>
        ''' Every vehicle respawned so far, across all calls, appended in the order the routes were
        ''' replayed.
        ''' </summary>
        Public CreatedVehicles As List(Of Vehicle)
        ''' <summary>
        ''' Snapshots taken before the trains are deleted, and emptied once they have been replayed.
        ''' </summary>
        Dim _routes As List(Of Route)


        ''' <summary>
        ''' Returns the vehicle that now stands for the train: the respawned one whose route
        ''' IsFrozen, or else the argument unchanged. The argument is also returned unchanged when
        ''' it is not a train model or has already been handled.
        ''' </summary>
        Private Function ArrangeConvoy(train As Vehicle, driver As Ped, Optional markDone As Boolean = False, Optional chain As Boolean = False) As Vehicle

            Try
                If Not Native.Function.Call(Of Boolean)(Hash.IS_THIS_MODEL_A_TRAIN, ToInputArgumentFromInt(train.Model.Hash)) Then

                    Return train
                Else
                    ' A handle already in the history means this train, or a respawn of it, was
                    ' arranged before, so nothing is rebuilt.
                    If _indexHistory.Contains(train.Handle) Then
                        Return train
                    End If

                    ' The handle is recorded before any work is done, so a failure further on
                    ' still blocks a retry on the same handle.
                    _indexHistory.Add(GetHandle(train))
                    _pendingVehicles.Clear()

                    For Each candidate As Vehicle In FindNearbyVehicles(GetPosition(train), 200)
                        Try
                            If IsEntityAlive(candidate) AndAlso GetModel(candidate).IsTrain Then
                                _pendingVehicles.Add(candidate)
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    ' The carriage set is built from the closest vehicle together with whatever
                    ' CollectNearbyVehicles adds to the list.
                    Dim closest As Vehicle = FindClosestVehicle(train)

                    If IsEntityAlive(closest) Then

                        Dim carriages As New List(Of Vehicle)
                        carriages.Add(closest)
                        CollectNearbyVehicles(closest, carriages)

                        Dim spawned As New List(Of Vehicle)

                        ' The train's speed is captured now, while the original still exists, so
                        ' that it can be reapplied to the whole chain at the end.
                        Dim velocity As Vector3 = GetVelocity(train)

                        For Each carriage As Vehicle In carriages
                            Try
                                ' Dead or invisible carriages get no route, so they are not
                                ' respawned.
                                If IsEntityAlive(carriage) AndAlso IsVisible(carriage) Then
                                    _routes.Add(New Route(carriage, train))
                                End If
                            Catch ex As Exception
                            End Try
                        Next

                        ' Random trains are switched off for one frame and then back on, after
                        ' every train is removed.
                        Native.Function.Call(Hash.DELETE_ALL_TRAINS)
                        CallNative(Hash.SET_RANDOM_TRAINS, New InputArgument() {ToInputArgumentFromBool(False)})
                        Wait(0)
                        Native.Function.Call(Hash.SET_RANDOM_TRAINS, ToInputArgumentFromBool(True))

                        For Each entry As Route In _routes

                            Try
                                entry.Model.Request()

                                ' The Wait after creation gives the new entity a frame before its
                                ' state is changed.
                                Dim created As Vehicle = World.CreateVehicle(entry.Model, entry.Position, entry.Heading)
                                Wait(0)

                                If IsEntityAlive(created) Then

                                    ' With several IsFrozen routes, the last one replayed becomes
                                    ' the return value.
                                    If entry.IsFrozen Then
                                        train = created
                                    End If

                                    CreatedVehicles.Add(created)

                                    Native.Function.Call(CType(&H60BF608F1B8CD1B6UL, Hash), created, entry.Livery)

                                    SetPrimaryColor(created, entry.PrimaryColor)
                                    SetSecondaryColor(created, entry.SecondaryColor)
                                    SetCustomPrimaryColor(created, entry.CustomPrimaryColor)
                                    created.CustomSecondaryColor = entry.CustomSecondaryColor

                                    For Each passenger As Ped In entry.Peds

                                        Try
                                            If IsEntityAlive(passenger) Then

                                                SetFreezePosition(passenger, False)

                                                SetVisible(passenger, True)

                                                ' The seat is looked up by the passenger's position
                                                ' in Peds, so Seats must be parallel to Peds. With a
                                                ' repeated ped, IndexOf finds only its first slot.
                                                Native.Function.Call(Hash.SET_PED_INTO_VEHICLE, ToInputArgumentFromPed(passenger), ToInputArgumentFromVehicle(created), ToInputArgumentFromInt(CInt(entry.Seats(entry.Peds.IndexOf(passenger)))))

                                            End If

                                        Catch

                                        End Try

                                    Next

                                    ApplyForce6(created, GetWorldDown())
                                    CallNative(Hash.SET_ENTITY_MAX_SPEED, New InputArgument() {ToInputArgumentFromVehicle(created), ToInputArgumentFromDouble(200.0)})
                                    SetVelocity(created, entry.Velocity)

                                    CallNativeWithArgs(-1, ResolveString(34094), created, ResolveString(34118))
                                    ' Recording the respawned handle keeps a later call from
                                    ' rebuilding this vehicle again.
                                    _indexHistory.Add(GetHandle(created))

                                    NativeBridge.StartAnimationTask(-1, Localization.StringTable.GetString(34148), created, "")
                                    CallNativeWithArgs(-1, ResolveString(25378), created, "")
                                    NativeBridge.StartAnimationTask(-1, ResolveString(25408), created, ResolveString(25422))

                                    Dim marker As New Placement(created, entry.Velocity)

                                    If marker IsNot Nothing Then
                                        marker.IsDone = markDone
                                    End If

                                    spawned.Add(created)

                                End If

                            Catch ex As Exception

                            End Try

                        Next

                        ' Routes are cleared even if some of them failed to spawn, so they are not
                        ' replayed on the next call.
                        _routes.Clear()

                        ' Chaining links the spawned vehicles pairwise in spawn order, so each
                        ' vehicle is attached to the one spawned after it.
                        If chain Then

                            Dim previous As Vehicle = Nothing
                            Dim direction As Short = 1

                            For index As Integer = 0 To GetVehicleCount(spawned) - 1
                                Try
                                    Dim current As Vehicle = spawned(index)

                                    If index = 0 Then
                                        previous = current
                                    Else
                                        ' The earlier vehicle is detached and frozen before
                                        ' attaching, so the link is made from a fixed position.
                                        Detach3(previous)
                                        SetFreezePosition(previous, True)

                                        If Not previous.IsAttachedTo(current) AndAlso Not IsAttachedTo5(current, previous) Then
                                            ' The offsets are ±0.55 of the current vehicle's Y
                                            ' dimension. A 10-unit length gives -5.5 and 5.5. The
                                            ' attach is skipped if the pair is already linked in
                                            ' either direction.
                                            NativeBridge.AttachEntityAtOffset(previous, current, 0, 0, New Vector3(0, CSng(GetModel(current).GetDimensions().Y * -0.55 * direction), 0), New Vector3(0, CSng(current.Model.GetDimensions().Y * 0.55 * direction), 0), GetZeroVector(), False, 0, False, False, False, 0)
                                        End If

                                        ' The direction stays 1 on every link, so each carriage
                                        ' sits on the same side of the one before along the chain.
                                        If direction = 1 Then
                                            direction = 1
                                        Else
                                            direction = 1
                                        End If

                                        previous = current
                                    End If
                                Catch ex As Exception
                                End Try
                            Next

                            ' One frame passes so the attachments apply before anything is
                            ' unfrozen.
                            Wait(0)

                            ' Unfreezing runs from last to first, which also releases the final
                            ' vehicle, though it was never frozen.
                            For index As Integer = GetVehicleCount(spawned) - 1 To 0 Step -1
                                Try
                                    SetFreezePosition(spawned(index), False)
                                Catch ex As Exception
                                End Try
                            Next

                            ' Every linked vehicle gets the original train's velocity, which
                            ' replaces the per-route velocities set at spawn.
                            For index As Integer = 0 To GetVehicleCount(spawned) - 1
                                Try
                                    SetVelocity(spawned(index), velocity)
                                Catch ex As Exception
                                End Try
                            Next

                        End If

                    End If

                End If

            Catch ex As Exception
            End Try

            ' If an exception interrupts the work, the value returned is whatever train held at
            ' that moment, which may already be a respawned vehicle.
            Return train
        End Function

    End Class

End Class
End Namespace
