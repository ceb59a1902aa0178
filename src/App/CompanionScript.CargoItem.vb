' Wraps game-scripting calls behind loosely typed helpers, and spawns, tears down and queries one
' companion ped per CargoItem. The PedState helpers take Object arguments and cast them to Entity,
' Ped or List before forwarding them to the game API or to NativeBridge, so a wrong runtime type
' throws InvalidCastException. The CargoItem constructor creates a ped from an outfit and moves
' it. It then wraps the ped in a PedState held in Binding and registers that PedState in
' _spawnedCompanions and the item in _markers. UpdatePedTask removes the blip and the _markers
' entry, and FindNearestEntity reads a per-item list of nearby live peds that it rebuilds only
' after more than a second has passed.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace App
    Partial Public Class CompanionScript
        Inherits Script

        Partial Private Class PedState

            ''' <summary>
            ''' This and RunScheduledAction pass the same four arguments straight through and differ
            ''' only in the NativeBridge member they reach.
            ''' </summary>
            Friend Shared Sub InvokeTimedAction(ByVal target As Object, ByVal action As Object, ByVal argument As Object, ByVal value As Double)
                Global.Audio.NativeBridge.SetScaledValue(target, action, argument, value)
            End Sub

            Friend Shared Sub RunScheduledAction(ByVal target As Object, ByVal action As Object, ByVal argument As Object, ByVal value As Double)
                Global.Audio.NativeBridge.SetPedStat(target, action, argument, value)
            End Sub

            ''' <summary>
            ''' A Nothing ignoredEntity casts to a Nothing Entity without throwing, but any other
            ''' non-Entity object throws InvalidCastException.
            ''' </summary>
            Friend Shared Function CapsuleCastExcludingEntity(ByVal source As Vector3, ByVal destination As Vector3, ByVal radius As Single, ByVal options As IntersectOptions, ByVal ignoredEntity As Object) As RaycastResult
                Return World.RaycastCapsule(source, destination, radius, options, CType(ignoredEntity, Entity))
            End Function

            ''' <summary>
            ''' A Nothing entity casts without error and then fails with NullReferenceException on
            ''' the member call, as in every helper here that casts and then uses a member.
            ''' </summary>
            Friend Shared Sub ApplyEntityForce(ByVal entity As Object, ByVal force As Vector3)
                CType(entity, Entity).ApplyForce(force)
            End Sub

            Friend Shared Function IsEntityAttached(ByVal entity As Object, ByVal other As Object) As Boolean
                Return CType(entity, Entity).IsAttachedTo(CType(other, Entity))
            End Function

            ''' <summary>
            ''' Resets the VB Err object, discarding the error number and description recorded by On
            ''' Error style handling.
            ''' </summary>
            Friend Shared Sub ClearErrorState()
                Err.Clear()
            End Sub

            ''' <summary>
            ''' Throws InvalidCastException unless items is exactly a List of DecalType.
            ''' </summary>
            Friend Shared Function GetTrackedCount(ByVal items As Object) As Integer
                Return CType(items, List(Of Global.Audio.NativeBridge.DecalType)).Count
            End Function

            Friend Shared Function GetBonePosition(ByVal ped As Object, ByVal bone As Bone) As Vector3
                Return CType(ped, Ped).GetBoneCoord(bone)
            End Function

            Friend Shared Function GetLocalOffset(ByVal entity As Object, ByVal worldCoords As Vector3) As Vector3
                Return CType(entity, Entity).GetOffsetFromWorldCoords(worldCoords)
            End Function

            Friend Shared Sub ShakeCamera(ByVal shake As CameraShake, ByVal amplitude As Single)
                GameplayCamera.Shake(shake, amplitude)
            End Sub

            Friend Shared Function GetRotation(ByVal entity As Object) As Vector3
                Return CType(entity, Entity).Rotation
            End Function

            ''' <summary>
            ''' Returns NativeBridge.RotationToDirection of the vector as is; this helper does no
            ''' normalisation of its own.
            ''' </summary>
            Friend Shared Function NormalizeOffset(ByVal vector As Vector3) As Vector3
                Return Global.Audio.NativeBridge.RotationToDirection(vector)
            End Function

            Friend Shared Function GetLeftVector() As Vector3
                Return Vector3.RelativeLeft
            End Function

            Friend Shared Function GetWorldOffset(ByVal entity As Object, ByVal offset As Vector3) As Vector3
                Return CType(entity, Entity).GetOffsetInWorldCoords(offset)
            End Function

            Friend Shared Function SubtractVectors(ByVal left As Vector3, ByVal right As Vector3) As Vector3
                Return left - right
            End Function

            Friend Shared Function VectorsDiffer(ByVal left As Vector3, ByVal right As Vector3) As Boolean
                Return left <> right
            End Function

            Friend Shared Function CapsuleCast(ByVal source As Vector3, ByVal destination As Vector3, ByVal radius As Single, ByVal options As IntersectOptions) As RaycastResult
                Return World.RaycastCapsule(source, destination, radius, options)
            End Function

            Friend Shared Function GetWorldUp() As Vector3
                Return Vector3.WorldUp
            End Function

            ''' <summary>
            ''' Relies on the scripting library's conversion from Single to InputArgument, then
            ''' returns the result boxed as Object.
            ''' </summary>
            Friend Shared Function BoxInputArgument(ByVal value As Single) As Object
                Return CType(value, InputArgument)
            End Function

            ''' <summary>
            ''' The value goes to NativeBridge.WithRotation as its second argument; no
            ''' multiplication happens in this helper.
            ''' </summary>
            Friend Shared Function ScaleVector(ByVal vector As Vector3, ByVal value As Double) As Vector3
                Return Global.Audio.NativeBridge.WithRotation(vector, value)
            End Function

            ''' <summary>
            ''' System.Math.Max returns NaN if either argument is NaN, and Minimum behaves the same
            ''' way.
            ''' </summary>
            Friend Shared Function Maximum(ByVal first As Double, ByVal second As Double) As Double
                Return System.Math.Max(first, second)
            End Function

            Friend Shared Function RaycastWorld(ByVal source As Vector3, ByVal destination As Vector3, ByVal options As IntersectOptions) As RaycastResult
                Return World.Raycast(source, destination, options)
            End Function

            Friend Shared Function NormalizeVector(ByVal vector As Vector3) As Vector3
                Return Vector3.Normalize(vector)
            End Function

            Friend Shared Sub SetCanRagdoll(ByVal ped As Object, ByVal value As Boolean)
                CType(ped, Ped).CanRagdoll = value
            End Sub

            Friend Shared Function Minimum(ByVal first As Double, ByVal second As Double) As Double
                Return System.Math.Min(first, second)
            End Function

            ''' <summary>
            ''' CStr formats with the current culture, so the decimal separator can differ between
            ''' machines.
            ''' </summary>
            Friend Shared Function ToText(ByVal value As Double) As Object
                Return CStr(value)
            End Function

            Friend Shared Sub ShowSubtitleForDuration(ByVal message As Object, ByVal duration As Integer)
                UI.ShowSubtitle(CStr(message), duration)
            End Sub

            Friend Shared Sub ShowSubtitleMessage(ByVal message As Object)
                UI.ShowSubtitle(CStr(message))
            End Sub

            Friend Shared Function GetFrontVector() As Vector3
                Return Vector3.RelativeFront
            End Function

            Friend Shared Function GetDirectionFromHeading(ByVal heading As Double) As Vector3
                Return Global.Audio.NativeBridge.FromHeading(heading)
            End Function

            Friend Shared Function GetHeading(ByVal entity As Object) As Single
                Return CType(entity, Entity).Heading
            End Function

            Friend Shared Sub SetMaxSpeed(ByVal entity As Object, ByVal speed As Single)
                CType(entity, Entity).MaxSpeed = speed
            End Sub

        End Class

        Partial Private Class CargoItem

            ''' <summary>
            ''' Holds the PedState built in the constructor, and every later use casts it back to
            ''' PedState; it stays Nothing if spawning failed.
            ''' </summary>
            Public Binding As Object
            Public IsActive As Boolean
            Public Leader As Object
            Public CachedEntity As Object
            Public Companions As List(Of Ped)
            ''' <summary>
            ''' Receives the value from CreateBlip, which UpdatePedTask later checks with
            ''' IsTrackedEntity and passes to RemoveBlip.
            ''' </summary>
            Public ActiveVehicle As Object
            Private IsPaused As Boolean
            Private IsWaiting As Boolean
            Private LastSeenTime As Date
            Private SpawnTime As Date
            Private ShouldRetarget As Boolean
            Public Priority As Short
            Private Distance As Double
            Public Target As Object
            Private CooldownEnd As Date
            Private Attempts As Short
            Private ExpireTime As Date
            Private SpawnPosition As Vector3
            Public ThreatLevel As Double
            Private CombatStyle As Byte
            Private MovementStyle As Byte
            Private TrackedPeds As List(Of Behavior)
            Private IsDriving As Boolean
            Private LastHitTime As Date
            Private PreviousPosition As Vector3
            Private TargetPosition As Vector3
            Private FleeStartTime As Date
            Private RespawnTime As Date
            Private Speed As Double
            Private Destination As Vector3
            Private LastUpdateTime As Date
            Private CheckTime As Date
            Private NextSpawnTime As Date
            Private IsCleanedUp As Boolean
            Private IsHostile As Boolean
            Private Score As Integer
            Private StartTime As Date
            Private Counter As Integer
            Private IsSpawned As Boolean
            Private Shared SharedState As Object
            ''' <summary>
            ''' Model name used when the outfit gives none; it is shared by all instances.
            ''' </summary>
            Private Shared DefaultPedModel As Object = "a_m_y_business_01"
            ''' <summary>
            ''' Cache filled by FindNearestEntity and reused until more than 1000 ms have passed
            ''' since LastNearbyScan.
            ''' </summary>
            Private NearbyEntities As New List(Of Entity)
            ''' <summary>
            ''' Starts at Date's default value, so the first FindNearestEntity call always sees more
            ''' than 1000 ms elapsed and scans.
            ''' </summary>
            Private LastNearbyScan As Date

            Public Sub New(ByVal outfit As Global.PedOutfits.OutfitLibrary.OutfitEntry)
                Dim model As Model
                Dim ped As Ped

                Binding = Nothing
                IsActive = False
                Leader = Nothing
                CachedEntity = Nothing
                Companions = New List(Of Ped)
                ActiveVehicle = Nothing
                IsPaused = False
                IsWaiting = False
                ShouldRetarget = False
                Priority = 0
                Distance = 0
                Target = Nothing
                Attempts = 0
                SpawnPosition = GetZeroVector()
                ThreatLevel = 0
                CombatStyle = 0
                MovementStyle = 0
                TrackedPeds = New List(Of Behavior)
                IsDriving = False
                TargetPosition = GetZeroVector()
                Speed = 0
                Destination = GetZeroVector()
                IsCleanedUp = False
                IsHostile = False
                Score = 0
                StartTime = GetCurrentTime()
                Counter = 0
                IsSpawned = False

                ' The outfit's ModelName is used when CompareStrings finds it differs from the
                ' empty literal; otherwise DefaultPedModel is used.
                If CompareStrings(outfit.ModelName, "", False) <> 0 Then
                    model = New Model(CStr(outfit.ModelName))
                Else
                    model = New Model(CStr(DefaultPedModel))
                End If

                ped = CType(CreatePed(model, Global.Audio.NativeBridge.GetRandomSpawnPoint(15, 15, True)), Ped)
                Wait2(0)

                ' On failure the constructor returns early, so IsActive stays False, Binding stays
                ' Nothing, and the item is added to neither _spawnedCompanions nor _markers.
                If Not Global.Audio.NativeBridge.IsEntityValid(ped) Then
                    UI.ShowSubtitle(CStr(GetEntityByHandle(29738)))
                    Return
                End If

                ' GetNextStreetPosition gets a random point within 300 units of the ped plus an
                ' upward ScaleVector term, and a second upward term is added to its result before
                ' SetPosition.
                SetPosition(ped, GetNextStreetPosition(GetPosition(ped).Around(300.0F) + ScaleVector(GetWorldUp(), 50.0F)) + ScaleVector(GetWorldUp(), 500.0F))
                outfit.ApplyOutfit(ped, False, False, False)

                ' The PedState has to exist before it is added to _spawnedCompanions, and
                ' ResetTask runs only after that registration.
                Binding = New PedState(ped, outfit)
                _spawnedCompanions.Add(CType(Binding, PedState))
                ResetTask(outfit)
                ActiveVehicle = CreateBlip(ped)
                ' Passes the ped and 100.0 to a native call identified only by its hash.
                CallNative(CType(&HDC2C5C242AAC342BUL, Hash), New InputArgument() {CType(ToInputArgument(ped), InputArgument), CType(DoubleToArgument(100.0), InputArgument)})
                CheckTime = GetCurrentTime()
                LastUpdateTime = GetCurrentTime()
                IsActive = True
                ' The item joins _markers only at the end, after the blip, timestamps and IsActive
                ' are set, so only fully built items are registered.
                _markers.Add(Me)
            End Sub

            ''' <summary>
            ''' Teardown runs in a fixed order: blip removal, then the call on the target, then
            ''' ResetMember, then removal from _markers.
            ''' </summary>
            Public Sub UpdatePedTask()
                If IsTrackedEntity(ActiveVehicle) Then
                    RemoveBlip(ActiveVehicle)
                End If

                ' Target is read from Binding before ResetMember receives Binding on the next
                ' step.
                If IsPedValid(CType(Binding, PedState).Target) Then
                    Global.Audio.NativeBridge.TrackEntity(CType(Binding, PedState).Target, 10000S, False)
                End If

                ResetMember(Binding)
                _markers.Remove(Me)
            End Sub

            Private Function FindNearestEntity(ByVal position As Vector3, ByVal radius As Double, ByVal includePeds As Boolean, ByVal includeActive As Boolean) As Entity
                Dim elapsed As TimeSpan = GetCurrentTime().Subtract(LastNearbyScan)

                ' Only time decides when to rescan, so a call within 1000 ms of the last scan
                ' reuses the old list even if the position or radius changed. Example: a scan at
                ' t=0 and a call at t=800 ms with a new position both answer from the t=0 list.
                If elapsed.TotalMilliseconds > 1000 Then
                    LastNearbyScan = GetCurrentTime()
                    ' The list is cleared before the rebuild, so a scan that finds nothing leaves
                    ' it empty instead of keeping stale entries.
                    ClearEntityList(NearbyEntities)

                    For Each candidate As Entity In CType(GetNearbyEntities(position, CSng(radius)), Entity())
                        ' An exception from one candidate is swallowed, so that entity is skipped
                        ' and the rebuild still finishes.
                        Try
                            If IsPedValid(candidate) Then
                                ' Keeps only live peds that are neither the bound target itself,
                                ' compared by handle, nor attached to it.
                                If GetHandle(candidate) <> GetHandle(CType(Binding, PedState).Target) AndAlso Not IsAttachedTo2(candidate, CType(Binding, PedState).Target) AndAlso IsAlive(candidate) Then
                                    NearbyEntities.Add(candidate)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    ' Sorting is done against the target's current position, not the position
                    ' argument used for the search.
                    Global.Audio.NativeBridge.SortEntitiesByDistance(NearbyEntities, GetPosition(CType(Binding, PedState).Target), True)
                End If

                ' Walks the list in the order the sort left it and returns the first entity that
                ' passes the filters, so the result depends on that order.
                For Each entity As Entity In NearbyEntities
                    ' includePeds and includeActive are alternatives: an entity qualifies if
                    ' either enabled test accepts it, and with both False nothing is returned.
                    If (includePeds AndAlso Global.Audio.NativeBridge.IsPedEntity(entity)) OrElse (includeActive AndAlso IsActivePed(entity)) Then
                        Dim member As PedState = FindMemberFor(entity)
                        ' An entity is skipped only when it maps to a PedState and that member and
                        ' this item's own PedState both report IsDead2. For example, a dead member
                        ' with a live own state still returns the entity.
                        If member Is Nothing OrElse Not (member.IsDead2 AndAlso CType(Binding, PedState).IsDead2) Then
                            Return entity
                        End If
                    End If
                Next

                ' Reached when the cache is empty or every entry was filtered out.
                Return Nothing
            End Function

        End Class

    End Class
End Namespace
