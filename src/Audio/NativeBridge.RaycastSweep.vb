' Walks a ray or capsule cast from a start point toward a target, through successive entities, and
' offers thin typed wrappers over game objects passed around as Object. Each RaycastSweep
' constructor casts once, then repeatedly re-casts from the latest hit point, ignoring the entity
' just hit, and collects hit coordinates and entities in order. The sweep stops at a non-entity
' hit, a repeated entity, a hit that barely moved, or a step cap. ChargeAttack's members each cast
' their Object arguments to the expected GTA or system type and forward one call. ScanState builds
' a settings menu from values read out of an INI file.
Namespace Audio
Partial Public Class NativeBridge
    Partial Public Class ChargeAttack
        ''' <summary>
        ''' Math.Round with no mode rounds halves to even, so 2.5 gives 2 and 3.5 gives 4.
        ''' </summary>
        Friend Shared Function RoundValue(value As Double) As Double
            Return Math.Round(value)
        End Function

        Friend Shared Function GetPedVehicle(ped As Object) As Object
            Return DirectCast(ped, GTA.Ped).CurrentVehicle
        End Function

        Friend Shared Function GetNearbyPeds(ped As Object, radius As Single) As Object
            Return GTA.World.GetNearbyPeds(DirectCast(ped, GTA.Ped), radius)
        End Function

        Friend Shared Sub SetCanRagdoll(ped As Object, value As Boolean)
            DirectCast(ped, GTA.Ped).CanRagdoll = value
        End Sub

        Friend Shared Sub ApplyPedTask(ped As Object, kind As AnimationKind)
            PlayPedAnimation(ped, kind)
        End Sub

        ''' <summary>
        ''' Turns an offset in the entity's own frame into world coordinates, so an offset of (0, 1,
        ''' 0) names the point one unit along the entity's local Y axis.
        ''' </summary>
        Friend Shared Function GetOffsetInWorldCoords2(entity As Object, offset As GTA.Math.Vector3) As GTA.Math.Vector3
            Return DirectCast(entity, GTA.Entity).GetOffsetInWorldCoords(offset)
        End Function

        Friend Shared Function ZeroVector() As GTA.Math.Vector3
            Return GTA.Math.Vector3.Zero
        End Function

        ''' <summary>
        ''' With textCompare True the Visual Basic comparison ignores case, so "abc" against "ABC"
        ''' gives 0. Otherwise it compares binary. The result is negative, zero or positive.
        ''' </summary>
        Friend Shared Function CompareStrings(left As Object, right As Object, textCompare As Boolean) As Integer
            Return Microsoft.VisualBasic.CompilerServices.Operators.CompareString(DirectCast(left, System.String), DirectCast(right, System.String), textCompare)
        End Function

        Friend Shared Function IsEntityDead(entity As Object) As Boolean
            Return DirectCast(entity, GTA.Entity).IsDead
        End Function

        Friend Shared Sub ApplyEntityForce(entity As Object, force As GTA.Math.Vector3)
            DirectCast(entity, GTA.Entity).ApplyForce(force)
        End Sub

        Friend Shared Sub DispatchTask(kind As Integer, first As Object, second As Object, third As Object)
            StartAnimationTask(kind, first, second, third)
        End Sub

        Friend Shared Function NextRandomDouble(random As Object) As Double
            Return DirectCast(random, System.Random).NextDouble()
        End Function

        Friend Shared Sub BreakVehicleDoor(vehicle As Object, door As GTA.VehicleDoor)
            DirectCast(vehicle, GTA.Vehicle).BreakDoor(door)
        End Sub

        Friend Shared Sub SmashVehicleWindow(vehicle As Object, window As GTA.VehicleWindow)
            DirectCast(vehicle, GTA.Vehicle).SmashWindow(window)
        End Sub

        ''' <summary>
        ''' Uses the Entity equality operator rather than reference equality.
        ''' </summary>
        Friend Shared Function AreEntitiesEqual(left As Object, right As Object) As Boolean
            Return DirectCast(left, GTA.Entity) = DirectCast(right, GTA.Entity)
        End Function

        ''' <summary>
        ''' The conversion to InputArgument lets a vehicle be passed as an argument to a native
        ''' call; PropAsArgument does the same for props.
        ''' </summary>
        Friend Shared Function VehicleAsArgument(vehicle As Object) As Object
            Return CType(DirectCast(vehicle, GTA.Vehicle), GTA.Native.InputArgument)
        End Function

        Friend Shared Function PropAsArgument(prop As Object) As Object
            Return CType(DirectCast(prop, GTA.Prop), GTA.Native.InputArgument)
        End Function

        Friend Shared Sub SetFreezePosition(entity As Object, value As Boolean)
            DirectCast(entity, GTA.Entity).FreezePosition = value
        End Sub

        Friend Shared Function WorldEastVector() As GTA.Math.Vector3
            Return GTA.Math.Vector3.WorldEast
        End Function

        Friend Shared Function WorldNorthVector() As GTA.Math.Vector3
            Return GTA.Math.Vector3.WorldNorth
        End Function

    End Class

    Public Class RaycastSweep
        ''' <summary>
        ''' Filled in cast order: every entity added here also has its hit point in HitPoints.
        ''' HitPoints can hold one more entry when the last hit was not an entity.
        ''' </summary>
        Public HitPoints As List(Of GTA.Math.Vector3)
        Public HitEntities As List(Of GTA.Entity)
        ''' <summary>
        ''' Read by IsCacheEmpty and GetCachedSweep. GetCachedSweep returns Nothing while it is
        ''' empty, since DirectCast of Nothing yields Nothing.
        ''' </summary>
        Private Shared _cachedSweep As Object

        Public Sub New(start As GTA.Math.Vector3, target As GTA.Math.Vector3, options As GTA.IntersectOptions, ignoreEntity As GTA.Entity)
            Dim result As GTA.RaycastResult
            Dim origin As GTA.Math.Vector3
            Dim lastEntity As GTA.Entity
            Dim count As Short
            Dim delta As GTA.Math.Vector3
            Dim lastHit As GTA.Math.Vector3
            ' Runs before any raycast in both constructors.
            EnsureSessionReady()
            HitPoints = New List(Of GTA.Math.Vector3)
            HitEntities = New List(Of GTA.Entity)
            result = RaycastFromTo(start, target, options, ignoreEntity)
            origin = start
            ' The first movement check compares against the world origin, so a first re-cast
            ' landing within 0.1 of (0,0,0) ends the sweep.
            lastHit = ZeroVector()
            lastEntity = Nothing
            count = 0
            ' Each pass records the current hit and then re-casts. A pass that hits nothing leaves
            ' both lists as they stand.
            Do While result.DitHitAnything
                origin = result.HitCoords
                HitPoints.Add(origin)
                ' A hit on world geometry rather than an entity records its point and ends the
                ' sweep, since there is no entity to ignore for the next cast.
                If Not result.DitHitEntity Then
                    Return
                End If
                ' Ends the sweep when the new hit is the entity already recorded last, so it is
                ' not added twice in a row. AndAlso means the handle is read only when
                ' IsInvalidEntity passes.
                If IsInvalidEntity(lastEntity) AndAlso result.HitEntity.Handle = GetEntityHandle(lastEntity) Then
                    Return
                End If
                lastEntity = result.HitEntity
                HitEntities.Add(result.HitEntity)
                ' Casts again from the hit point toward the same target, ignoring the entity just
                ' hit so the ray can continue past it.
                result = RaycastFromTo(origin, target, options, lastEntity)
                delta = SubtractVectors(result.HitCoords, lastHit)
                ' Stops when the new hit lies within 0.1 of the previous one. For example, (10, 0,
                ' 0) followed by (10.05, 0, 0) has a length of 0.05, so the loop ends before
                ' recording it.
                If delta.Length() < 0.1 Then
                    Return
                End If
                lastHit = result.HitCoords
                count += 1S
                ' count equals the pass number after the increment, so the sixteenth pass sets it
                ' to 16 and returns. The lists therefore hold at most 16 entries each.
                If count > 15 Then
                    Return
                End If
            Loop
        End Sub

        ''' <summary>
        ''' Same walk as the ray constructor but with a capsule of the given radius, narrowed to
        ''' Single for the capsule cast, so hits can register off the centre line.
        ''' </summary>
        Public Sub New(start As GTA.Math.Vector3, target As GTA.Math.Vector3, radius As Double, options As GTA.IntersectOptions, ignoreEntity As GTA.Entity)
            Dim result As GTA.RaycastResult
            Dim origin As GTA.Math.Vector3
            Dim lastEntity As GTA.Entity
            Dim count As Short
            Dim delta As GTA.Math.Vector3
            Dim lastHit As GTA.Math.Vector3
            EnsureSessionReady()
            HitPoints = New List(Of GTA.Math.Vector3)
            HitEntities = New List(Of GTA.Entity)
            result = RaycastCapsuleFrom(start, target, CSng(radius), options, ignoreEntity)
            origin = start
            lastHit = GTA.Math.Vector3.Zero
            lastEntity = Nothing
            count = 0
            Do While result.DitHitAnything
                origin = result.HitCoords
                HitPoints.Add(origin)
                If Not result.DitHitEntity Then
                    Return
                End If
                ' Reads Handle straight from lastEntity rather than through GetEntityHandle, under
                ' the same AndAlso guard.
                If IsInvalidEntity(lastEntity) AndAlso result.HitEntity.Handle = lastEntity.Handle Then
                    Return
                End If
                lastEntity = result.HitEntity
                HitEntities.Add(result.HitEntity)
                ' Re-casts the capsule from the last hit, ignoring the entity just recorded, with
                ' the same radius and options as the first cast.
                result = GTA.World.RaycastCapsule(origin, target, CSng(radius), options, lastEntity)
                delta = SubtractVectors(result.HitCoords, lastHit)
                If delta.Length() < 0.1 Then
                    Return
                End If
                lastHit = result.HitCoords
                count += 1S
                If count > 15 Then
                    Return
                End If
            Loop
        End Sub

        Friend Shared Sub EnsureSessionReady()
            k.Engine.gbi()
        End Sub

        ''' <summary>
        ''' The ignored entity arrives as Object and is cast to Entity. Nothing passes through as no
        ''' entity to ignore.
        ''' </summary>
        Friend Shared Function RaycastFromTo(source As GTA.Math.Vector3, target As GTA.Math.Vector3, options As GTA.IntersectOptions, ignoreEntity As Object) As GTA.RaycastResult
            Return GTA.World.Raycast(source, target, options, DirectCast(ignoreEntity, GTA.Entity))
        End Function

        Friend Shared Function ZeroVector() As GTA.Math.Vector3
            Return GTA.Math.Vector3.Zero
        End Function

        Friend Shared Function IsInvalidEntity(entity As Object) As Boolean
            Return NativeBridge.IsEntityValid(entity)
        End Function

        Friend Shared Function GetEntityHandle(entity As Object) As Integer
            Return DirectCast(entity, GTA.Entity).Handle
        End Function

        ''' <summary>
        ''' Gives the vector from right to left. The constructors take its length as the distance
        ''' between successive hits.
        ''' </summary>
        Friend Shared Function SubtractVectors(left As GTA.Math.Vector3, right As GTA.Math.Vector3) As GTA.Math.Vector3
            Return left - right
        End Function

        Friend Shared Function IsCacheEmpty() As Boolean
            Return _cachedSweep Is Nothing
        End Function

        Friend Shared Function GetCachedSweep() As RaycastSweep
            Return DirectCast(_cachedSweep, RaycastSweep)
        End Function

        Friend Shared Function RaycastCapsuleFrom(source As GTA.Math.Vector3, target As GTA.Math.Vector3, radius As Single, options As GTA.IntersectOptions, ignoreEntity As Object) As GTA.RaycastResult
            Return GTA.World.RaycastCapsule(source, target, radius, options, DirectCast(ignoreEntity, GTA.Entity))
        End Function

    End Class

    Partial Public Class ScanState
        Public MinX As Double
        Public Heading As Double
        Public Altitude As Double
        Public EndX As Double
        Public EndY As Double
        Public Damage As Double
        Public Distance As Double
        Public TargetEntity As Object
        Public Target As Object
        Private LastUpdate As DateTime
        Private IsActive As Boolean
        Private Shared _instanceCache As Object

        ''' <summary>
        ''' TargetEntity is the script's settings file, where the delayed save and ShowReport write
        ''' the values (section 32480); they start as last saved there, else as the reset leaves them
        ''' (start 0, end 1) with a step of 1. Target is the editor's menu, hidden until X+Y: one row
        ''' for each label ProcessInput compares, the six values, the step, the report, the reset and
        ''' the closing row.
        ''' </summary>
        Public Sub New()
            Dim ini As New App.Ini.IniFile("", "")
            Dim menu As New Overlay.Menu(GetScriptName(), False, False)
            Dim section As String = Localization.StringTable.GetString(32480)
            TargetEntity = ini
            MinX = ini.ReadDouble(Localization.StringTable.GetString(32464), section, 0, True)
            Heading = ini.ReadDouble(Localization.StringTable.GetString(32500), section, 0, True)
            Altitude = ini.ReadDouble(Localization.StringTable.GetString(32516), section, 0, True)
            EndX = ini.ReadDouble(Localization.StringTable.GetString(32532), section, 1, True)
            EndY = ini.ReadDouble(Localization.StringTable.GetString(32548), section, 1, True)
            Damage = ini.ReadDouble(Localization.StringTable.GetString(32564), section, 1, True)
            Distance = ini.ReadDouble(Localization.StringTable.GetString(32580), section, 1, True)
            ' Each row pairs a string-table id with the value shown beside it. CStr turns each
            ' Double into its text, so 1 shows as "1". The last three rows carry an empty value.
            For Each row As Object() In New Object()() {New Object() {32464, MinX}, New Object() {32500, Heading}, New Object() {32516, Altitude}, New Object() {32532, EndX}, New Object() {32548, EndY}, New Object() {32564, Damage}, New Object() {32686, Distance}, New Object() {32714, ""}, New Object() {32774, ""}, New Object() {1542, ""}}
                menu.AddOption(Localization.StringTable.GetString(CInt(row(0))), Localization.StringTable.GetString(CInt(row(0))), CStr(row(1)), -1, False, Nothing)
            Next
            Target = menu
        End Sub

        ''' <summary>
        ''' DirectCast throws InvalidCastException if Target is not an Overlay.Menu. The constructor
        ''' always sets one.
        ''' </summary>
        Public Function ReadRecordFlag() As Boolean
            Return DirectCast(Target, Overlay.Menu).IsSelectionSaved
        End Function

    End Class

End Class
End Namespace
