' Answers spatial and tracking questions about game entities through game natives and raycasts.
' Downward capsule or ray casts, plus a ground probe, decide whether an entity has clear space or
' a drop below it. Peds are tracked as RagdollHold entries in the shared _cameraRecords list, and
' animation records are looked up by entity handle in _blockRecords. Nearest vehicle, ped and prop
' searches return the closest match within a radius. List sorting delegates to DistanceComparer.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Audio
Partial Public Class NativeBridge


    ''' <summary>
    ''' Returns False at once for an entity in water. Otherwise it casts a 0.5-radius capsule from
    ''' the entity's position straight down by its model height, and returns True only when the
    ''' capsule hits nothing. For example, a model 2 units tall probes down to 2 units below its
    ''' position.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function IsUnderwaterClear(ByVal o As Object) As Boolean
        If CType(o, Entity).IsInWater Then
            Return False
        End If
        Dim result = CastCapsuleRay(CType(o, Entity).Position, AddVectors(GetEntityPosition(o), ScaleVector(GetWorldDownVector(), GetEntityModel(o).GetDimensions().Z)), 0.5F, IntersectOptions.Everything, o)
        Return Not result.DitHitAnything
    End Function
    ''' <summary>
    ''' True means open space below: no hit within distance and no ground close by. The checks run
    ''' in order, and each later one runs only while nothing has yet blocked.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function IsLedgeReachable(ByVal o As Object, Optional ByVal distance As Double = 0.5, Optional ByVal options As IntersectOptions = IntersectOptions.Everything, Optional ByVal radius As Double = 0.5) As Boolean
        Dim blocked As Boolean
        Dim hit As RaycastResult
        If IsEntityInWater(o) Then
            Return False
        End If
        ' A positive radius sweeps a capsule. Zero or a negative radius falls back to a thin ray
        ' over the same downward segment.
        If radius > 0 Then
            hit = World.RaycastCapsule(GetEntityPosition(o), AddVectors(CType(o, Entity).Position, GetWorldDownVector() * CSng(distance)), CSng(radius), options, CType(o, Entity))
        Else
            hit = RaycastIgnoringEntity(CType(o, Entity).Position, AddVectors(CType(o, Entity).Position, ScaleVector(Vector3.WorldDown, CSng(distance))), options, o)
        End If
        blocked = hit.DitHitAnything
        If Not blocked AndAlso IsPedEntity(o) Then
            ' Peds get a second ray, from 0.2 below the root bone down to 1.25 below the entity
            ' position. This catches surfaces the first cast missed between the body and the feet.
            hit = RaycastIgnoringEntity(AddVectors(GetPedBoneCoord(CType(o, Ped), Bone.SKEL_ROOT), GetWorldDownVector() * 0.2F), AddVectors(GetEntityPosition(o), GetWorldDownVector() * 1.25F), IntersectOptions.Everything, o)
            If hit.DitHitAnything Then
                ' World geometry always blocks. An entity hit blocks only if it is not attached to
                ' the ped in either direction, so carried or attached objects are ignored.
                If Not hit.DitHitEntity Then
                    blocked = True
                ElseIf Not IsEntityAttachedTo(hit.HitEntity, o) AndAlso Not IsEntityAttachedTo(o, hit.HitEntity) Then
                    blocked = True
                End If
            End If
        End If
        If Not blocked Then
            ' The ground is found from a point 0.5 above the entity. Height is the entity Z minus
            ' the ground Z. It blocks when -distance < height < distance. With distance 0.5,
            ' ground 0.3 below blocks, while ground 1.0 below does not. Ground 0.5 or more above
            ' also does not block.
            Dim ground As Vector3 = DropToGround(CType(o, Entity).Position + ScaleVector(GetWorldUp(), 0.5F))
            If Not (GetEntityPosition(o).Z - ground.Z >= distance) Then
                If GetEntityPosition(o).Z - ground.Z > distance * -1.0 Then
                    blocked = True
                End If
            End If
        End If
        Return Not blocked
    End Function
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Sub ReleaseTrackedPeds()
        ' Walking from the last index down keeps the remaining indices valid if MonitorRagdollHold
        ' removes the entry it is handed.
        For i As Integer = CountRagdollHolds(_cameraRecords) - 1 To 0 Step -1
            MonitorRagdollHold(_cameraRecords(i))
        Next
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Sub TrackPed(ByVal o As Object, Optional ByVal timeoutMs As Integer = 5000, Optional ByVal flag As Boolean = False, Optional ByVal completed As Boolean = True)
        ' A ped already held, as judged by IsSameEntity, makes the call return with nothing
        ' changed, so repeat calls do not duplicate.
        For Each item As RagdollHold In _cameraRecords
            If IsSameEntity(item.Ped, o) Then
                Return
            End If
        Next
        Dim record As RagdollHold = New RagdollHold(CType(o, Ped), flag)
        record.TimeoutMs = timeoutMs
        record.Completed = completed
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Sub UntrackPed(ByVal o As Object)
        ' Ragdoll is re-enabled before the search, so it is restored even when the ped was never
        ' tracked.
        SetPedCanRagdoll(o, True)
        For i As Integer = CountRagdollHolds(_cameraRecords) - 1 To 0 Step -1
            ' Entries whose ped no longer exists are skipped rather than compared. Only the first
            ' handle match from the end is removed, and then the loop stops.
            If DoesEntityExist(_cameraRecords(i).Ped) Then
                If GetEntityHandle(_cameraRecords(i).Ped) = GetEntityHandle(o) Then
                    RemoveRagdollHoldAt(_cameraRecords, i)
                    Return
                End If
            End If
        Next
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Sub DrawMarker(ByVal startPoint As Vector3, ByVal endPoint As Vector3, ByVal owner As Object, ByVal damage As Integer, ByVal speed As Double, ByVal weaponHash As Integer, Optional ByVal reserved As Boolean = True, Optional ByVal perfectAccuracy As Boolean = True, Optional ByVal audible As Boolean = True, Optional ByVal invisible As Boolean = True)
        ' The call fires one bullet from startPoint to endPoint through the native, with arguments
        ' in its order: start, end, damage, accuracy, weapon, owner, audible, invisible and speed.
        ' A missing or nonexistent owner is sent as entity 0.
        If owner IsNot Nothing AndAlso DoesEntityExist(owner) Then
            CallNative(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, New InputArgument() {ToFloatArg(startPoint.X), startPoint.Y, ToFloatArg(startPoint.Z), endPoint.X, endPoint.Y, ToFloatArg(endPoint.Z), ToIntArg(damage), ToBoolArg(perfectAccuracy), weaponHash, ToEntityArg(owner), ToBoolArg(audible), ToBoolArg(invisible), DoubleToInputArgument(speed)})
        Else
            CallNative(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, New InputArgument() {ToFloatArg(startPoint.X), startPoint.Y, ToFloatArg(startPoint.Z), ToFloatArg(endPoint.X), ToFloatArg(endPoint.Y), ToFloatArg(endPoint.Z), ToIntArg(damage), perfectAccuracy, ToIntArg(weaponHash), ToIntArg(0), ToBoolArg(audible), ToBoolArg(invisible), DoubleToInputArgument(speed)})
        End If
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function FindEntityRecord(ByVal o As Object) As AnimRecord
        ' Records whose owner fails DoesEntityExist are skipped. Returns the first handle match, or
        ' Nothing.
        For Each record As AnimRecord In _blockRecords
            If DoesEntityExist(record.Owner) Then
                If CType(record.Owner, Entity).Handle = GetEntityHandle(o) Then
                    Return record
                End If
            End If
        Next
        Return Nothing
    End Function
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function TryRegisterEntity(ByVal o As Object, ByVal flag As Boolean) As Boolean
        ' The lookup goes through FindAnimRecord. When no record is found, a fresh AnimRecord is
        ' built for the ped, so it starts without stored foot state.
        Dim record As AnimRecord = CType(FindAnimRecord(o), AnimRecord)
        If record Is Nothing Then
            record = New AnimRecord(CType(o, Ped))
        End If
        ' The flag picks the foot: True checks the left foot and False checks the right.
        If flag Then
            Return HasLeftFootLanded(record)
        End If
        Return HasRightFootLanded(record)
    End Function
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function IsFacingTarget(ByVal o As Object, ByVal target As Object) As Object
        ' Both directions are flattened to the horizontal plane, and the headings are rounded to
        ' whole degrees before they are compared.
        Dim facing As Vector3 = DirectionFromRotation(GetEntityRotation(o))
        Dim toTarget As Vector3 = NormalizeVector(SubtractVectors(CType(target, Entity).Position, GetEntityPosition(o)))
        facing.Z = 0F
        toTarget.Z = 0F
        ProjectToVector2(AddVectors(CType(o, Entity).Position, ScaleVector(Vector3.WorldUp, 1.5F)))
        Dim targetAngle As Double = RoundDouble(GetDirectionHeading(toTarget), 0)
        Dim facingAngle As Double = RoundDouble(GetDirectionHeading(facing), 0)
        Dim difference As Double = AbsoluteValue(GetSignedAngleDifference(targetAngle, facingAngle))
        ' Differences above 165 are folded to 180 minus the difference. So 170 becomes 10 and
        ' passes, meaning a target nearly straight behind counts as well as one ahead. A
        ' difference of 90 stays 90 and fails.
        If Not (difference <= 165.0) Then
            difference = 180.0 - difference
        End If
        Return difference < 15.0
    End Function
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function GetNearestVehicle(ByVal o As Object, ByVal position As Vector3, ByVal radius As Double) As Vehicle
        ' 100000 acts as "no candidate yet". If nothing qualifies, Nothing is returned.
        Dim nearestDistance As Double = 100000.0
        Dim nearest As Vehicle = Nothing
        Dim vehicles As Vehicle() = CType(GetNearbyVehiclesOfPed(CType(o, Ped), CSng(radius)), Vehicle())
        For Each candidate As Vehicle In vehicles
            Try
                If IsEntityValid(candidate) Then
                    ' The candidate's handle is compared with o's handle to exclude o itself.
                    ' Distance is measured from o's position, and the radius limit is inclusive.
                    If candidate.Handle <> GetEntityHandle(o) Then
                        Dim candidatePosition As Vector3 = GetEntityPosition(candidate)
                        Dim distance As Double = candidatePosition.DistanceTo(GetEntityPosition(o))
                        If distance <= radius Then
                            ' A strict improvement is required, so on equal distances the earlier
                            ' vehicle in the array wins.
                            If Not (distance >= nearestDistance) Then
                                nearest = candidate
                                nearestDistance = distance
                            End If
                        End If
                    End If
                End If
            Catch
            End Try
        Next
        Return nearest
    End Function
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function GetNearestPed(ByVal o As Object, ByVal position As Vector3, ByVal radius As Double) As Ped
        Dim nearestDistance As Double = 100000.0
        Dim nearest As Ped = Nothing
        ' This is the same nearest search as for vehicles. The list comes from World.GetNearbyPeds
        ' around o, o is excluded by handle, ties keep the earlier ped, and per-candidate errors
        ' are ignored.
        Dim peds As Ped() = World.GetNearbyPeds(CType(o, Ped), CSng(radius))
        For Each candidate As Ped In peds
            Try
                If DoesEntityExist(candidate) Then
                    If GetEntityHandle(candidate) <> GetEntityHandle(o) Then
                        Dim candidatePosition As Vector3 = GetEntityPosition(candidate)
                        Dim distance As Double = candidatePosition.DistanceTo(CType(o, Entity).Position)
                        If Not (distance > radius) Then
                            If distance < nearestDistance Then
                                nearest = candidate
                                nearestDistance = distance
                            End If
                        End If
                    End If
                End If
            Catch
            End Try
        Next
        Return nearest
    End Function
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function GetNearestProp(ByVal model As Integer, ByVal position As Vector3, ByVal radius As Double, Optional ByVal isMission As Boolean = False) As Prop
        ' The native looks for the closest object of the given model around position. The result
        ' is then re-checked to exist and to lie within the radius, inclusive, and Nothing is
        ' returned otherwise.
        Dim found As Prop = [Function].Call(Of Prop)(Hash.GET_CLOSEST_OBJECT_OF_TYPE, position.X, ToFloatArg(position.Y), ToFloatArg(position.Z), radius, model, ToBoolArg(isMission))
        If DoesEntityExist(found) Then
            Dim propPosition As Vector3 = found.Position
            If Not (propPosition.DistanceTo(position) > radius) Then
                Return found
            End If
        End If
        Return Nothing
    End Function
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Sub SortEntitiesByDistance(ByRef o As List(Of Entity), ByVal position As Vector3, Optional ByVal reverse As Boolean = True)
        ' The list is sorted in place by distance to position, with the comparer's Reverse flag
        ' deciding the order. Any exception is swallowed, leaving the list as Sort left it.
        Try
            Dim comparer As DistanceComparer = New DistanceComparer
            comparer.ReferencePoint = position
            comparer.Reverse = reverse
            o.Sort(comparer)
        Catch
        End Try
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Sub SortPedsByDistance(ByRef o As List(Of Ped), ByVal position As Vector3, Optional ByVal reverse As Boolean = True)
        ' This mirrors SortEntitiesByDistance for a ped list, with the same comparer setup and the
        ' same swallowed errors.
        Try
            Dim comparer As DistanceComparer = New DistanceComparer
            comparer.ReferencePoint = position
            comparer.Reverse = reverse
            o.Sort(comparer)
        Catch
        End Try
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function IsEntityDead2(ByVal o As Object) As Boolean
        Return [Function].Call(Of Boolean)(Hash.DOES_BLIP_EXIST, BlipToInputArgument(o))
    End Function

End Class
End Namespace
