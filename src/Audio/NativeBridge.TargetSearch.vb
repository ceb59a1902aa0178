' Wraps engine native calls, addressed by hash, for entity checks, and keeps shared timestamps and
' lists between calls. `RecordUpdateTime` and `HasUpdateTimedOut` share `_lastUpdateTime`.
' `CollectNearbyPeds` and `CollectNearbyEntities` are throttled scans: each refills its shared
' list only after its cache interval has passed, and callers read the lists through the getters.
' `FindClosestEntity` picks an entity along a ray, first by raycast and then by scanning a list.
' When given Nothing it scans `_nearbyEntities`, so `CollectNearbyEntities` should run before it.
Imports GTA
Imports GTA.Math

Namespace Audio
Partial Public Class NativeBridge

    ''' <summary>
    ''' If `target` does not compare equal to an empty string, `ToInt(target)` replaces `handle`;
    ''' otherwise the `handle` argument, default -1, goes to the native unchanged.
    ''' </summary>
    Public Shared Function IsEntityReady(target As Object, Optional handle As Long = -1) As Boolean
        If CompareStrings(target, "", False) <> 0 Then
            handle = ToInt(target)
        End If
        Return Native.Function.Call(Of Boolean)(CType(10999174976919095634UL, Native.Hash), ToIntArg(CInt(handle)))
    End Function

    ''' <summary>
    ''' Same handle selection as `IsEntityReady`, but it tests with `CStr` and discards the native's
    ''' result.
    ''' </summary>
    Public Shared Sub SetEntityHeading(target As Object, Optional handle As Long = -1)
        If CStr(target) <> "" Then
            handle = ToInt(target)
        End If
        Native.Function.Call(CType(16515533089562745515UL, Native.Hash), ToIntArg(CInt(handle)))
    End Sub

    Public Shared Function GetLastUpdateTime() As DateTime
        Return _lastUpdateTime
    End Function

    Public Shared Sub RecordUpdateTime()
        _lastUpdateTime = GetNow()
    End Sub

    ''' <summary>
    ''' Comparison is strict: with `timeoutMs` 1000, 1500 ms since the last `RecordUpdateTime` gives
    ''' True, while exactly 1000 ms gives False.
    ''' </summary>
    Public Shared Function HasUpdateTimedOut(timeoutMs As Integer) As Boolean
        Dim current As DateTime = GetNow()
        Dim elapsed As TimeSpan = current.Subtract(_lastUpdateTime)
        Return elapsed.TotalMilliseconds > timeoutMs
    End Function

#Region "GTAUTILS"
    ''' <summary>
    ''' An attached target is left untouched. A `mode` equal to the sentinel -666 is replaced by
    ''' `CurrentMode`. Two natives then run in order, the first on the ped with True and the second
    ''' with all seven values. `amount` goes through `ToShortArg`, while `duration` is passed as the
    ''' raw Short.
    ''' </summary>
    Public Shared Sub ConfigureEntity(target As Object, Optional amount As Short = 1000, Optional duration As Short = 1000, Optional mode As ActionMode = CType(-666, ActionMode), Optional option1 As Boolean = True, Optional option2 As Boolean = True, Optional option3 As Boolean = False)
        If IsEntityAttached(target) Then Exit Sub

        If mode = CType(-666, ActionMode) Then
            mode = CurrentMode
        End If

        Native.Function.Call(CType(12765514099411209770UL, Native.Hash), ToPedArg(target), True)
        CallNative(CType(12581363652839441482UL, Native.Hash), New Native.InputArgument() {ToPedArg(target), ToShortArg(amount), duration, ToIntArg(CInt(mode)), ToBoolArg(option1), ToBoolArg(option2), ToBoolArg(option3)})
    End Sub

    ''' <summary>
    ''' Any exception from the argument conversion or the native becomes False, so
    ''' `FindClosestEntity` can use this as a guard on `found` or on list entries that may be
    ''' Nothing or stale.
    ''' </summary>
    Public Shared Function IsEntityValid(target As Object) As Boolean
        Dim result As Boolean
        Try
            result = Native.Function.Call(Of Boolean)(CType(8230805619690780346UL, Native.Hash), ToEntityArg(target))
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Calls the same native hash as `IsEntityValid`, but on a raw integer handle instead of a
    ''' converted entity.
    ''' </summary>
    Public Shared Function IsHandleValid2(handle As Integer) As Boolean
        Dim result As Boolean
        Try
            result = Native.Function.Call(Of Boolean)(CType(8230805619690780346UL, Native.Hash), handle)
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Unlike `IsEntityValid`, this and the two checks below have no exception handler, so a
    ''' conversion or native failure propagates to the caller.
    ''' </summary>
    Public Shared Function IsPedEntity(target As Object) As Boolean
        Return Native.Function.Call(Of Boolean)(CType(5929769480716891198UL, Native.Hash), ToEntityArg(target))
    End Function

    Public Shared Function IsVehicleEntity(target As Object) As Boolean
        Return Native.Function.Call(Of Boolean)(CType(7694118761768769374UL, Native.Hash), ToEntityArg(target))
    End Function

    Public Shared Function IsPropEntity(target As Object) As Boolean
        Return Native.Function.Call(Of Boolean)(CType(10189615146141002062UL, Native.Hash), ToEntityArg(target))
    End Function

    ''' <summary>
    ''' Rescans only when more than `_pedCacheMs` has passed since the last scan. It returns True
    ''' after a refresh and False while the cache is fresh, leaving `_nearbyPeds` untouched. For
    ''' example, with a 500 ms cache and a scan 300 ms ago it returns False at once.
    ''' </summary>
    Public Shared Function CollectNearbyPeds(target As Object, radius As Double, Optional aliveOnly As Boolean = True, Optional maxCount As Integer = 20) As Boolean
        Dim result As Boolean
        Dim current As DateTime = GetNow()
        Dim elapsed As TimeSpan = current.Subtract(_pedScanStamp)

        If elapsed.TotalMilliseconds > _pedCacheMs Then
            ' The stamp is set before scanning, so a scan that throws part-way still blocks the
            ' next one for a full interval.
            _pedScanStamp = GetNow()
            ClearPedList(_nearbyPeds)
            Dim peds() As Ped = CType(GetNearbyPedsAt(GetEntityPosition(target), CSng(radius)), Ped())
            For Each foundPed As Ped In peds
                Try
                    If DoesEntityExist(foundPed) Then
                        ' With `aliveOnly` False every existing ped is kept, and its health is
                        ' never read.
                        If Not aliveOnly OrElse GetEntityHealth(foundPed) > 0 Then
                            _nearbyPeds.Add(foundPed)
                            ' Peds whose max health exceeds 300 also get both flags cleared as
                            ' they are collected.
                            If GetPedMaxHealth(foundPed) > 300 Then
                                foundPed.AlwaysDiesOnLowHealth = False
                                foundPed.CanWrithe = False
                            End If
                            ' The cap is tested after adding, so with `maxCount` 20 the list ends
                            ' with 21 peds.
                            If _nearbyPeds.Count > maxCount Then
                                Exit For
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            result = True
        Else
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the shared list itself, so the next refresh clears and refills what callers hold.
    ''' </summary>
    Public Shared Function GetNearbyPeds() As List(Of Ped)
        Return _nearbyPeds
    End Function

#Region "CRITERION"
    ''' <summary>
    ''' Fills one shared list with peds first and vehicles second, both counting toward `maxCount`.
    ''' It returns True on a refresh and False while `_entityCacheMs` has not elapsed.
    ''' </summary>
    Public Shared Function CollectNearbyEntities(target As Object, radius As Double, Optional includeDead As Boolean = True, Optional excludeOwnVehicle As Boolean = True, Optional maxCount As Integer = 100, Optional pedRadius As Double = -1) As Boolean
        Dim current As DateTime = Now
        Dim elapsed As TimeSpan = current.Subtract(_entityScanStamp)

        If elapsed.TotalMilliseconds > _entityCacheMs Then
            _entityScanStamp = GetNow()
            ClearEntityList(_nearbyEntities)

            ' -1 is a sentinel meaning the ped search uses the same `radius` as the vehicle
            ' search.
            If pedRadius = -1 Then
                pedRadius = radius
            End If

            Dim peds() As Ped = CType(GetNearbyPedsOfPed(CType(target, Ped), CSng(pedRadius)), Ped())
            For Each foundPed As Ped In peds
                Try
                    If DoesEntityExist(foundPed) Then
                        If includeDead OrElse GetEntityHealth(foundPed) > 0 Then
                            _nearbyEntities.Add(foundPed)
                            If GetPedMaxHealth(foundPed) > 300 Then
                                foundPed.AlwaysDiesOnLowHealth = False
                                SetPedCanWrithe(foundPed, False)
                            End If
                            ' If peds stop the loop at `maxCount`+1, the vehicle loop still adds
                            ' one vehicle before its own check returns. With 100 that gives 102
                            ' entries.
                            If EntityListCount(_nearbyEntities) > maxCount Then
                                Exit For
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next

            ' The own-vehicle exclusion applies only when `target` is a ped, since `ownVehicle`
            ' otherwise stays Nothing.
            Dim isPed As Boolean = IsEntityAPed(target)
            Dim ownVehicle As Vehicle = Nothing
            If isPed Then
                ownVehicle = CType(GetPedCurrentVehicle(CType(target, Ped)), Vehicle)
            End If

            Dim vehicles() As Vehicle = CType(GetNearbyVehiclesOfPed(CType(target, Ped), CSng(radius)), Vehicle())
            For Each foundVehicle As Vehicle In vehicles
                Try
                    If DoesEntityExist(foundVehicle) Then
                        If Not (excludeOwnVehicle AndAlso isPed AndAlso ObjectsEqual(foundVehicle, ownVehicle)) Then
                            _nearbyEntities.Add(foundVehicle)
                            If EntityListCount(_nearbyEntities) > maxCount Then
                                Return True
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Shared list reference, replaced in place by each `CollectNearbyEntities` refresh.
    ''' </summary>
    Public Shared Function GetNearbyEntities() As List(Of Entity)
        Return _nearbyEntities
    End Function

    ''' <summary>
    ''' Origin and direction default to the gameplay camera. Because a Vector3 `Nothing` is the zero
    ''' vector, passing a zero vector also means the camera is used. `bestDistance` starts at 10000
    ''' so the first match within `maxOffset` always wins.
    ''' </summary>
    Public Shared Function FindClosestEntity(entities As List(Of Entity), Optional maxOffset As Double = 2, Optional pickClosest As Boolean = True, Optional includePeds As Boolean = True, Optional includeVehicles As Boolean = True, Optional excludedHandles As List(Of Integer) = Nothing, Optional skipBetween As Boolean = True, Optional origin As Vector3 = Nothing, Optional direction As Vector3 = Nothing, Optional skipDead As Boolean = False, Optional useRaycast As Boolean = True, Optional visibleOnly As Boolean = True, Optional maxDistance As Double = 200) As Entity
        Dim bestDistance As Double = 10000
        Dim found As Entity = Nothing

        If entities Is Nothing Then
            entities = _nearbyEntities
        End If

        Dim distance As Double
        Dim linePoint As Vector3
        Dim start As Vector3 = GameplayCamera.Position
        Dim aim As Vector3 = GameplayCamera.Direction

        If origin <> Nothing Then
            start = origin
        End If
        If direction <> Nothing Then
            aim = direction
        End If

        ' Moves the ray start one direction length forward before both the raycast and the list
        ' scan.
        start += aim

        If useRaycast Then
            ' The player character is ignored by the ray. If the thin ray misses, a capsule of
            ' radius 0.3 along the same segment gets a second try.
            Dim hit As RaycastResult = World.Raycast(start, start + aim * CSng(maxDistance), IntersectOptions.Everything, Game.Player.Character)
            If Not hit.DitHitEntity Then
                hit = World.RaycastCapsule(start, start + aim * CSng(maxDistance), 0.3F, IntersectOptions.Everything, Game.Player.Character)
            End If
            If hit.DitHitEntity Then
                If Not visibleOnly OrElse hit.HitEntity.IsVisible OrElse IsPedEntity(hit.HitEntity) Then
                    If Not hit.HitEntity.IsAttachedTo(Game.Player.Character) Then
                        found = hit.HitEntity
                    End If
                End If
            End If
            If Not includePeds AndAlso IsPedEntity(found) OrElse (Not includeVehicles AndAlso IsVehicleEntity(found) OrElse IsPropEntity(found)) Then
                found = Nothing
            End If
        End If

        ' A raycast hit is dropped if it is excluded, is a dead ped under `skipDead`, or is an
        ' invisible attached non-ped. Dropping it leads to the list scan.
        If IsEntityValid(found) Then
            If Not found.IsVisible AndAlso found.IsAttached() AndAlso Not IsPedEntity(found) OrElse (excludedHandles IsNot Nothing AndAlso excludedHandles.Contains(found.Handle) OrElse skipDead AndAlso IsPedEntity(found) AndAlso Not found.IsAlive) Then
                found = Nothing
            End If
        End If

        If Not IsEntityValid(found) Then
            ' Each candidate must be valid, on screen, not excluded, not attached to the player
            ' and within `maxDistance` of the player. Invisible entities pass only if they are
            ' peds or `visibleOnly` is False.
            For Each candidate As Entity In entities
                Try
                    If IsEntityValid(candidate) AndAlso candidate.IsOnScreen Then
                        If excludedHandles Is Nothing OrElse Not excludedHandles.Contains(candidate.Handle) Then
                            If Not visibleOnly OrElse candidate.IsVisible OrElse IsPedEntity(candidate) Then
                                If Not candidate.IsAttachedTo(Game.Player.Character) Then
                                    If candidate.Position.DistanceTo(Game.Player.Character.Position) < maxDistance Then
                                        Dim current As Entity = candidate
                                        Dim isPed As Boolean = IsPedEntity(current)
                                        Dim isVehicle As Boolean = IsVehicleEntity(current)

                                        Try
                                            If includeVehicles Then
                                                ' A ped in a vehicle is swapped for that vehicle.
                                                ' `isPed` and `isVehicle` were taken beforehand, so
                                                ' the type filters below still judge the original
                                                ' ped.
                                                If isPed AndAlso IsEntityValid(CType(current, Ped).CurrentVehicle) Then
                                                    If includeVehicles Then
                                                        current = CType(current, Ped).CurrentVehicle
                                                    End If
                                                End If
                                            End If
                                        Catch ex As Exception
                                        End Try

                                        If Not includePeds Then
                                            If isPed Then
                                                Continue For
                                            End If
                                        End If
                                        If isPed Then
                                            If skipDead AndAlso Not current.IsAlive Then
                                                Continue For
                                            End If
                                        End If
                                        If Not includeVehicles Then
                                            If isVehicle Then
                                                Continue For
                                            End If
                                        End If

                                        distance = current.Position.DistanceTo(start)
                                        ' With `skipBetween`, a candidate nearer to the ray start
                                        ' than to the player is skipped.
                                        If skipBetween Then
                                            If distance < current.Position.DistanceTo(Game.Player.Character.Position) Then
                                                Continue For
                                            End If
                                        End If

                                        ' Projects along the ray by the candidate's straight-line
                                        ' range, then measures its offset from that point. Start
                                        ' (0,0,0), aim (0,1,0) and an entity at (1,10,0) give a
                                        ' range of about 10.05 and an offset of about 1.0, which
                                        ' is accepted under `maxOffset` 2. The projection matches
                                        ' the range only when aim has length 1.
                                        linePoint = start + aim * CSng(distance)
                                        distance = current.Position.DistanceTo(linePoint)
                                        If distance < maxOffset Then
                                            ' With `pickClosest` False, the first candidate inside
                                            ' `maxOffset` is returned without comparing the rest.
                                            If Not pickClosest Then
                                                found = current
                                                Exit For
                                            End If
                                            If distance < bestDistance Then
                                                bestDistance = distance
                                                found = current
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        End If

        ' Re-applies the invisible-attached and excluded-handle filters, since the scan may have
        ' swapped a ped for its vehicle.
        If IsEntityValid(found) Then
            If Not found.IsVisible AndAlso found.IsAttached() AndAlso Not IsPedEntity(found) OrElse excludedHandles IsNot Nothing AndAlso excludedHandles.Contains(found.Handle) Then
                found = Nothing
            End If
        End If

        Return found
    End Function
#End Region

#End Region
End Class
End Namespace
