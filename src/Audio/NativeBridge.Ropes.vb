' Collects static helpers on NativeBridge that wrap game natives by hash: clearing entities near a
' point, per-ped effect and force calls, visibility and attachment queries, raycast construction,
' a screen fade check and rope creation. Many helpers turn loose Object arguments into native
' input arguments and forward them through CallNative or GTA.Native.Function.Call. Rope creation
' runs from CreateRopeBetweenEntities to CreateRopeBetweenPoints. That method works out the length
' and rotation, calls CreateRopeFromParams, and then waits ten frames before an optional
' activation native on the rope's handle.
Namespace Audio
Partial Public Class NativeBridge
    ''' <summary>
    ''' An entity within the radius is kept only if it is neither the player's character nor the
    ''' player's current vehicle and it matches at least one enabled type flag. It is then moved to
    ''' a point derived from WorldDown.Around(100) scaled by 100, and DeleteEntity runs on it. Any
    ''' exception inside the per-entity block is caught, so the loop goes on with the next entity.
    ''' </summary>
    Public Shared Sub SendNearbyEntitiesAway(ByVal position As GTA.Math.Vector3, ByVal radius As Double, Optional ByVal includePeds As Boolean = True, Optional ByVal includeVehicles As Boolean = True, Optional ByVal includeProps As Boolean = True)
        For Each entity As GTA.Entity In CType(GetNearbyEntities(position, CSng(radius)), GTA.Entity())
            Try
                If DoesEntityExist(entity) Then
                    If AreEntitiesDifferent(entity, GetPlayerCharacter(GTA.Game.Player)) AndAlso AreEntitiesDifferent(entity, GetPedCurrentVehicle(CType(GetPlayer(), GTA.Player).Character)) Then
                        If (IsEntityAPed(entity) AndAlso includePeds) OrElse (IsEntityAVehicle(entity) AndAlso includeVehicles) OrElse (IsEntityAProp(entity) AndAlso includeProps) Then
                            entity.Position = ScaleVector(GTA.Math.Vector3.WorldDown.Around(100.0F), 100.0F)
                            DeleteEntity(entity)
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Forwards the ped through ToPedArg with a fixed 1.0 to a native via CallNative;
    ''' StartEntityEffect has the same shape with a different hash.
    ''' </summary>
    Public Shared Sub PulseEntityEffect(ByVal ped As Object, Optional ByVal amount As Double = 1.0)
        CallNative(CType(12282701622993938988UL, GTA.Native.Hash), New GTA.Native.InputArgument() {ToPedArg(ped), DoubleToInputArgument(1.0)})
    End Sub
    Public Shared Sub StartEntityEffect(ByVal ped As Object, Optional ByVal amount As Double = 1.0)
        CallNative(CType(10930477480769179255UL, GTA.Native.Hash), New GTA.Native.InputArgument() {ToPedArg(ped), DoubleToInputArgument(1.0)})
    End Sub
    ''' <summary>
    ''' Calls GTA.Native.Function.Call directly rather than CallNative, with the handle converted by
    ''' StringToInputArgument. IsHandleValid reads the same kind of handle and returns the native's
    ''' Boolean boxed as Object.
    ''' </summary>
    Public Shared Sub ReleaseEntityHandle(ByVal handle As Object)
        GTA.Native.Function.Call(CType(15179134168094313033UL, GTA.Native.Hash), New GTA.Native.InputArgument() {StringToInputArgument(handle)})
    End Sub
    Public Shared Function IsHandleValid(ByVal handle As Object) As Object
        Return GTA.Native.Function.Call(Of Boolean)(CType(3567472081491954419UL, GTA.Native.Hash), New GTA.Native.InputArgument() {StringToInputArgument(handle)})
    End Function
    ''' <summary>
    ''' SetNameBlocked(target, True) runs before the native on every call. Here value goes through
    ''' the implicit Double-to-InputArgument conversion, while ApplyEntityForce and
    ''' ApplyEntityImpulse route it through DoubleToInputArgument and CallNative.
    ''' </summary>
    Public Shared Sub SetEntityPairValue(ByVal ped As Object, ByVal target As Object, Optional ByVal value As Double = 1.0)
        SetNameBlocked(target, True)
        GTA.Native.Function.Call(CType(12649086252934573039UL, GTA.Native.Hash), New GTA.Native.InputArgument() {ToPedArg(ped), StringToInputArgument(target), value})
    End Sub
    Public Shared Sub ApplyEntityForce(ByVal ped As Object, ByVal target As Object, Optional ByVal value As Double = 1.0)
        SetNameBlocked(target, True)
        CallNative(CType(5592521861259579479UL, GTA.Native.Hash), New GTA.Native.InputArgument() {ToPedArg(ped), StringToInputArgument(target), DoubleToInputArgument(value)})
    End Sub
    Public Shared Sub ApplyEntityImpulse(ByVal ped As Object, ByVal target As Object, Optional ByVal value As Double = 1.0)
        SetNameBlocked(target, True)
        CallNative(CType(2748008704641313954UL, GTA.Native.Hash), New GTA.Native.InputArgument() {ToPedArg(ped), StringToInputArgument(target), DoubleToInputArgument(value)})
    End Sub
    Public Shared Sub SetEntityFlags2(ByVal ped As Object, ByVal firstFlag As Boolean, ByVal secondFlag As Boolean)
        CallNative(CType(9857172108909181906UL, GTA.Native.Hash), New GTA.Native.InputArgument() {ToPedArg(ped), ToBoolArg(firstFlag), ToBoolArg(secondFlag)})
    End Sub
    ''' <summary>
    ''' Casts entity straight to GTA.Entity, so an object that is not an entity raises
    ''' InvalidCastException; IsPedActive converts through ToEntityArg instead.
    ''' </summary>
    Public Shared Function IsEntityVisible(ByVal entity As Object) As Boolean
        Return GTA.Native.Function.Call(Of Boolean)(CType(12782111407971274001UL, GTA.Native.Hash), New GTA.Native.InputArgument() {CType(entity, GTA.Entity)})
    End Function
    Public Shared Function IsEntityOnScreen(ByVal entity As Object) As Boolean
        Return GTA.Native.Function.Call(Of Boolean)(CType(14938748105593315532UL, GTA.Native.Hash), New GTA.Native.InputArgument() {CType(entity, GTA.Entity)})
    End Function
    Public Shared Function IsPedActive(ByVal entity As Object) As Boolean
        Return GTA.Native.Function.Call(Of Boolean)(CType(2786199138849258315UL, GTA.Native.Hash), New GTA.Native.InputArgument() {ToEntityArg(entity)})
    End Function
    ''' <summary>
    ''' Returns Nothing at once when entity is not attached. Otherwise it scans the entities within
    ''' radius (default 2.0) of its position and returns the first existing one it is attached to,
    ''' or Nothing if none matches. A candidate that throws during the checks is skipped.
    ''' </summary>
    Public Shared Function FindNearestEntity(ByVal entity As Object, Optional ByVal radius As Double = 2.0) As GTA.Entity
        If IsEntityAttached(entity) Then
            For Each candidate As GTA.Entity In CType(GetNearbyEntities(GetEntityPosition(entity), CSng(radius)), GTA.Entity())
                Try
                    If DoesEntityExist(candidate) Then
                        If IsEntityAttachedTo(entity, candidate) Then Return candidate
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Both overloads only cast ignored to GTA.Entity and construct a RaycastSweep; Nothing passes
    ''' through as Nothing, and the second overload adds a sweep radius.
    ''' </summary>
    Public Shared Function CreateRaycast(ByVal source As GTA.Math.Vector3, ByVal target As GTA.Math.Vector3, ByVal options As GTA.IntersectOptions, ByVal ignored As Object) As RaycastSweep
        Return New RaycastSweep(source, target, options, CType(ignored, GTA.Entity))
    End Function
    Public Shared Function CreateRaycast(ByVal source As GTA.Math.Vector3, ByVal target As GTA.Math.Vector3, ByVal radius As Double, ByVal options As GTA.IntersectOptions, ByVal ignored As Object) As RaycastSweep
        Return New RaycastSweep(source, target, radius, options, CType(ignored, GTA.Entity))
    End Function
    ''' <summary>
    ''' Only when the parameterless native returns True and the player's character passes
    ''' IsEntityAlive2 are two Double values read and negatives clamped to zero. The screen fades in
    ''' over 1000 unless both values are at least 10000. For example, (-5, 12000) becomes (0, 12000)
    ''' and fades, while (10000, 10000) does not.
    ''' </summary>
    Public Shared Sub WaitForPlayerPosition()
        Dim posX As Double
        Dim posY As Double
        If GTA.Native.Function.Call(Of Boolean)(CType(12785665044532404610UL, GTA.Native.Hash)) Then
            If IsEntityAlive2(GTA.Game.Player.Character) Then
                posX = GTA.Native.Function.Call(Of Double)(CType(14340384834815123402UL, GTA.Native.Hash))
                posY = GTA.Native.Function.Call(Of Double)(CType(5792747526117565206UL, GTA.Native.Hash))
                ' Because the test is written as Not (posX >= 0.0), a NaN reading is also reset to
                ' 0, which the posY test does not do.
                If Not (posX >= 0.0) Then
                    posX = 0.0
                End If
                If posY < 0.0 Then
                    posY = 0.0
                End If
                If Not (posX >= 10000.0 AndAlso posY >= 10000.0) Then
                    FadeScreenIn(1000)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Converts the coordinates and rotation to Single vectors and casts ropeType to GTA.RopeType.
    ''' It then passes length, minLength and breakable to AddRope and casts the result to GTA.Rope.
    ''' </summary>
    Public Shared Function CreateRopeFromParams(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal rotX As Double, ByVal rotY As Double, ByVal rotZ As Double, ByVal length As Double, ByVal ropeType As Integer, ByVal maxLength As Double, ByVal minLength As Double, ByVal windingSpeed As Double, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal rigid As Boolean, ByVal segmentLength As Double, ByVal breakable As Boolean, ByRef handleArgument As GTA.Native.InputArgument) As GTA.Rope
        Return CType(AddRope(CType(ropeType, GTA.RopeType), New GTA.Math.Vector3(CSng(x), CSng(y), CSng(z)), New GTA.Math.Vector3(CSng(rotX), CSng(rotY), CSng(rotZ)), CSng(length), CSng(minLength), breakable), GTA.Rope)
    End Function
    Public Shared Function CreateRopeBetweenEntities(ByVal source As Object, ByVal target As Object, Optional ByVal factor As Double = 1.0, Optional ByVal length As Double = 0.0, Optional ByVal activate As Boolean = True) As GTA.Rope
        ' When the source is a ped and the target fails DoesEntityExist, the caller's factor and length
        ' are replaced, so the rope spans exactly the current distance.
        If IsPedEntity(source) AndAlso Not DoesEntityExist(target) Then
            factor = 1.0
            length = GetDistance(CType(source, GTA.Entity).Position, GetEntityPosition(target))
        End If
        ' In every case the start comes from GetEntityPosition(source) and the end from target
        ' cast to GTA.Entity, and CreateRopeBetweenPoints resolves factor and length.
        Return CreateRopeBetweenPoints(GetEntityPosition(source), CType(target, GTA.Entity).Position, factor, length, activate)
    End Function
    Public Shared Function CreateRopeBetweenPoints(ByVal startPos As GTA.Math.Vector3, ByVal endPos As GTA.Math.Vector3, Optional ByVal factor As Double = 1.0, Optional ByVal length As Double = 0.0, Optional ByVal activate As Boolean = True) As GTA.Rope
        Dim from As GTA.Math.Vector3
        Dim ropeLength As Double
        Dim handleArgument As GTA.Native.InputArgument
        Dim rotation As GTA.Math.Vector3
        Dim rope As GTA.Rope
        from = startPos
        ' Length is the distance times factor unless a positive length argument overrides it, and
        ' a non-positive product falls back to 1.0. For a 5-unit span, factor 1.5 gives 7.5,
        ' length 3 gives 3, and factor 0 gives 1.0.
        ropeLength = GetDistance(startPos, endPos) * factor
        If length > 0.0 Then
            ropeLength = length
        ElseIf ropeLength <= 0.0 Then
            ropeLength = 1.0
        End If
        handleArgument = New GTA.Native.InputArgument(0)
        ' A parameterless native runs before each rope is created.
        CallNative(CType(11209523089359657153UL, GTA.Native.Hash), New GTA.Native.InputArgument() {})
        ' Rotation comes from the normalized start-to-end direction passed through WithRotation
        ' with 0.0.
        rotation = WithRotation(NormalizeVector(SubtractVectors(endPos, startPos)), 0.0)
        ' Uses rope type 4, the resolved length as both length and maximum, and 1.0 as minimum;
        ' handleArgument starts as an InputArgument of 0 and is passed ByRef.
        rope = CreateRopeFromParams(from.X, from.Y, from.Z, rotation.X, rotation.Y, rotation.Z, ropeLength, 4, ropeLength, 1.0, 0.0, False, False, False, 10.0, False, handleArgument)
        ' Ten frames pass before activation. Activation is sent only when activate is True, using
        ' the handle from GetRopeHandle.
        WaitFrames(10)
        If activate Then
            CallNative(CType(8143371989984347952UL, GTA.Native.Hash), New GTA.Native.InputArgument() {GetRopeHandle(rope)})
        End If
        Return rope
    End Function
End Class
End Namespace
