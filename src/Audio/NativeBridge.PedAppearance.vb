' Wraps game native calls as shared helpers on the partial NativeBridge class, covering nearby
' props, ped type, ped clothing components and props, explosion checks, a camera-relative point
' and weapon snapshots. Most helpers take the ped or entity as Object, pass it through argument
' converters and make a single native call, so they keep no state of their own.
' RegisterEntityWeapons is the exception: it finds or adds an entry in the shared _propRegistry
' list and rewrites that entry's weapon history. SpawnProps and GetPedStatus swallow exceptions,
' while the other helpers let failures reach the caller.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Security.Cryptography
Imports System.Text

Namespace Audio
    Partial Public Class NativeBridge

        ''' <summary>
        ''' Repeatedly takes the closest object of the given model within radius of position,
        ''' detaches it, moves it to the zero vector and releases it, until no such object is left
        ''' in range. When target exists, the loop stops at the first prop that IsEntityAttachedTo
        ''' does not report as attached to target, so only attached props are removed. All errors
        ''' are swallowed.
        ''' </summary>
        Shared Sub SpawnProps(ByVal model As Integer, ByVal position As Vector3, Optional ByVal radius As Double = 25, Optional ByVal target As Entity = Nothing)
            Try
                Dim nearestProp As Prop = [Function].Call(Of Prop)(Hash.GET_CLOSEST_OBJECT_OF_TYPE, ToFloatArg(position.X), ToFloatArg(position.Y), ToFloatArg(position.Z), radius, ToIntArg(model), ToIntArg(0))
                ' Holds each prop already handled, so the loop ends if the native hands back one
                ' it has already seen instead of spinning on it.
                Dim seen As New List(Of Prop)
                Do
                    If Not DoesEntityExist(nearestProp) Then Exit Do

                    Dim propPosition As Vector3 = GetEntityPosition(nearestProp)
                    ' The native's own radius filter is checked again here, so a prop reported
                    ' outside the sphere ends the loop.
                    If Not (propPosition.DistanceTo(position) < radius) Then Exit Do

                    Try
                        If DoesEntityExist(target) AndAlso Not IsEntityAttachedTo(target, nearestProp) Then Exit Do

                        Try
                            DetachEntity(nearestProp)
                            ' Moving the prop to the zero vector takes it out of the search
                            ' sphere, so the next query can return a different object.
                            SetEntityPosition(nearestProp, GetZeroVector())
                            nearestProp.MarkAsNoLongerNeeded()
                        Catch ex As Exception
                        End Try

                        nearestProp = [Function].Call(Of Prop)(Hash.GET_CLOSEST_OBJECT_OF_TYPE, ToFloatArg(position.X), position.Y, position.Z, radius, ToIntArg(model), ToIntArg(0))
                    Catch ex As Exception
                    End Try

                    ' With no target, the loop ends only when no prop is found, the prop found is
                    ' out of range, or this repeat check is hit.
                    If seen.Contains(nearestProp) Then Exit Do
                    seen.Add(nearestProp)
                Loop
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Reads the native ped type and casts it straight to PedAttribute. If the call throws, the
        ''' result is PedAttribute.Unknown.
        ''' </summary>
        Shared Function GetPedStatus(ByVal pedEntity As Object) As PedAttribute
            Dim status As PedAttribute
            Try
                status = CType([Function].Call(Of Integer)(Hash.GET_PED_TYPE, ToPedArg(pedEntity)), PedAttribute)
            Catch ex As Exception
                status = PedAttribute.Unknown
            End Try
            Return status
        End Function

        ''' <summary>
        ''' True only for the Cop, Army and Swat types. Unknown and every other type give False.
        ''' </summary>
        Shared Function IsPedDisabled(ByVal pedEntity As Object) As Boolean
            Dim status As PedAttribute = GetPedStatus(CType(pedEntity, Ped))
            Return status = PedAttribute.Cop OrElse status = PedAttribute.Army OrElse status = PedAttribute.Swat
        End Function

        ''' <summary>
        ''' Hashes the UTF-8 bytes of text with MD5 and appends each byte formatted with the string
        ''' returned by GetText(23444). A text that is not a String makes DirectCast throw, and a
        ''' null text makes GetBytes throw.
        ''' </summary>
        Shared Function ComputeMd5Hash(ByVal text As Object) As String
            Dim result As String = ""
            Using hasher As MD5 = CType(CreateMd5(), MD5)
                Dim bytes As Byte() = hasher.ComputeHash(Encoding.UTF8.GetBytes(DirectCast(text, String)))
                Dim builder As New StringBuilder()
                For i As Integer = 0 To bytes.Length - 1
                    AppendText(builder, bytes(i).ToString(DirectCast(GetText(23444), String)))
                Next
                result = DirectCast(BuilderToText(builder), String)
            End Using
            Return result
        End Function

        ''' <summary>
        ''' GetCursorPos fills the point structure, and its integer coordinates are converted to
        ''' Single.
        ''' </summary>
        Shared Function GetCursorPosition() As Vector2
            Dim point As CursorPoint = Nothing
            GetCursorPos(point)
            Return New Vector2(CSng(point.X), CSng(point.Y))
        End Function

        ''' <summary>
        ''' Returns the IS_EXPLOSION_IN_SPHERE result, which is True when an explosion of
        ''' explosionType exists inside the sphere. The default of -1 is passed to the native
        ''' unchanged.
        ''' </summary>
        Shared Function IsAreaClear(ByVal position As Vector3, ByVal radius As Double, Optional ByVal explosionType As Short = -1) As Boolean
            Return [Function].Call(Of Boolean)(Hash.IS_EXPLOSION_IN_SPHERE, ToShortArg(explosionType), ToFloatArg(position.X), position.Y, ToFloatArg(position.Z), radius)
        End Function

        ''' <summary>
        ''' True if an explosion of any one of the ten listed types is inside the sphere. OrElse
        ''' stops at the first match.
        ''' </summary>
        Shared Function IsLocationSafe(ByVal position As Vector3, ByVal radius As Double) As Boolean
            Return IsAreaClear(position, radius, 34) OrElse
                IsAreaClear(position, radius, 23) OrElse
                IsAreaClear(position, radius, 14) OrElse
                IsAreaClear(position, radius, 21) OrElse
                IsAreaClear(position, radius, 12) OrElse
                IsAreaClear(position, radius, 30) OrElse
                IsAreaClear(position, radius, 22) OrElse
                IsAreaClear(position, radius, 20) OrElse
                IsAreaClear(position, radius, 19) OrElse
                IsAreaClear(position, radius, 13)
        End Function

        ''' <summary>
        ''' Checks the 40 types from 0 to 39, skipping the ten that IsLocationSafe tests. For
        ''' example, only a type-5 explosion gives True here, while only a type-34 explosion gives
        ''' False here but True from IsLocationSafe.
        ''' </summary>
        Shared Function IsLocationClear(ByVal position As Vector3, ByVal radius As Double) As Boolean
            For explosionType As Short = 0 To 39
                Select Case explosionType
                    ' These cases are left empty on purpose, so these types are never queried.
                    Case 21, 14, 23, 34, 12, 22, 30, 20, 19, 13
                    Case Else
                        If IsAreaClear(position, radius, explosionType) Then Return True
                End Select
            Next
            Return False
        End Function

        Shared Sub SetEntityFlags(ByVal target As Object, ByVal p1 As Boolean, ByVal p2 As Boolean)
            [Function].Call(Hash.SET_ENTITY_AS_MISSION_ENTITY, ToEntityArg(target), ToBoolArg(p1), ToBoolArg(p2))
        End Sub

        ''' <summary>
        ''' Subtracts the camera direction scaled by distance from the value returned by
        ''' GetCameraRotation, then moves the result down by drop. With snapToGround, the ground is
        ''' probed from 500 units above that point and the result is set 2 units above the ground
        ''' found.
        ''' </summary>
        Shared Function GetRandomSpawnPoint(Optional ByVal distance As Double = 15.0, Optional ByVal drop As Double = 15.0, Optional ByVal snapToGround As Boolean = True) As Vector3
            Dim point As Vector3 = SubtractVectors(GetCameraRotation(), ScaleVector(DirectionFromRotation(GetCameraRotation2()), CSng(distance))) + ScaleVector(Vector3.WorldDown, CSng(drop))
            If snapToGround Then
                point = AddVectors(GetGroundPosition(AddVectors(point, ScaleVector(GetWorldUp(), 500.0F))), ScaleVector(Vector3.WorldUp, 2.0F))
            End If
            Return point
        End Function

        Shared Sub SetPedAppearance(ByVal pedEntity As Object, ByVal componentId As Short, ByVal drawableId As Short, ByVal textureId As Short, Optional ByVal paletteId As Short = 0)
            [Function].Call(Hash.SET_PED_COMPONENT_VARIATION, ToPedArg(pedEntity), componentId, ToShortArg(drawableId), ToShortArg(textureId), ToShortArg(paletteId))
        End Sub

        ''' <summary>
        ''' Returns the drawable index of the given component slot.
        ''' </summary>
        Shared Function GetPedStat2(ByVal pedEntity As Object, ByVal componentId As Integer) As Integer
            Return [Function].Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, CType(pedEntity, Ped), ToIntArg(componentId))
        End Function

        ''' <summary>
        ''' Returns the texture index of the given component slot.
        ''' </summary>
        Shared Function GetEntityValue(ByVal pedEntity As Object, ByVal componentId As Integer) As Integer
            Return [Function].Call(Of Integer)(Hash.GET_PED_TEXTURE_VARIATION, ToPedArg(pedEntity), ToIntArg(componentId))
        End Function

        ''' <summary>
        ''' Calls SET_PED_DEFAULT_COMPONENT_VARIATION, which restores default components. It does
        ''' not touch tasks.
        ''' </summary>
        Shared Sub ClearPedTasks(ByVal pedEntity As Object)
            [Function].Call(Hash.SET_PED_DEFAULT_COMPONENT_VARIATION, ToPedArg(pedEntity))
        End Sub

        ''' <summary>
        ''' Applies random component variations through SET_PED_RANDOM_COMPONENT_VARIATION.
        ''' </summary>
        Shared Sub ResetPed(ByVal pedEntity As Object)
            CallNative(Hash.SET_PED_RANDOM_COMPONENT_VARIATION, New InputArgument() {CType(pedEntity, Ped)})
        End Sub

        ''' <summary>
        ''' Returns a Boolean typed as Object, so callers must cast the result.
        ''' </summary>
        Shared Function HasPedComponent(ByVal pedEntity As Object, ByVal componentId As Short, ByVal drawableId As Short, ByVal textureId As Short) As Object
            Return [Function].Call(Of Boolean)(Hash.IS_PED_COMPONENT_VARIATION_VALID, ToPedArg(pedEntity), ToShortArg(componentId), drawableId, ToShortArg(textureId))
        End Function

        ''' <summary>
        ''' Sets a prop slot's drawable and texture. attach is passed as the native's last Boolean.
        ''' </summary>
        Shared Sub SetPedProperty(ByVal pedEntity As Object, ByVal componentId As Short, ByVal drawableId As Short, ByVal textureId As Short, Optional ByVal attach As Boolean = True)
            CallNative(Hash.SET_PED_PROP_INDEX, New InputArgument() {CType(pedEntity, Ped), ToShortArg(componentId), drawableId, ToShortArg(textureId), ToBoolArg(attach)})
        End Sub

        ''' <summary>
        ''' Returns the prop drawable index for the slot. The texture index comes from
        ''' GetPedStatValue.
        ''' </summary>
        Shared Function GetPedDataValue(ByVal pedEntity As Object, ByVal componentId As Integer) As Integer
            Return [Function].Call(Of Integer)(Hash.GET_PED_PROP_INDEX, ToPedArg(pedEntity), ToIntArg(componentId))
        End Function

        Shared Function GetPedStatValue(ByVal pedEntity As Object, ByVal componentId As Integer) As Integer
            Return [Function].Call(Of Integer)(Hash.GET_PED_PROP_TEXTURE_INDEX, ToPedArg(pedEntity), componentId)
        End Function

        ''' <summary>
        ''' Removes every prop from the ped in one native call.
        ''' </summary>
        Shared Sub ResetPedState3(ByVal pedEntity As Object)
            CallNative(Hash.CLEAR_ALL_PED_PROPS, New InputArgument() {ToPedArg(pedEntity)})
        End Sub

        ''' <summary>
        ''' Finds the registry entry whose _retryCount equals a nonzero id, or whose owner is the
        ''' same Entity, and creates one if none matches. It then replaces that entry's _history
        ''' with one SavedWeapon per weapon hash the ped currently holds.
        ''' </summary>
        Shared Sub RegisterEntityWeapons(ByVal owner As Object, Optional ByVal id As Integer = 0)
            Dim record As PropRecord = Nothing

            For Each existing As PropRecord In _propRegistry
                ' An id of 0 never matches by id, so those owners are matched only by entity.
                If (existing._retryCount = id AndAlso id <> 0) OrElse CType(existing._owner, Entity) = CType(owner, Entity) Then
                    record = existing
                    Exit For
                End If
            Next

            If record Is Nothing Then
                record = New PropRecord()
                record._retryCount = id
                ' _isPaused is set only when the entry is created, from whether owner is the
                ' player character, and is not updated on later calls.
                record._isPaused = AreSameEntity(owner, GetPlayerCharacter(GetPlayer()))
                _propRegistry.Add(record)
                record._owner = owner
            End If

            ' The history is cleared before it is refilled, so repeated calls replace the snapshot
            ' instead of adding duplicate entries.
            ClearSavedWeapons(record._history)

            For Each hashValue As WeaponHash In GetWeaponHashes()
                If CType(GetPedWeapons(owner), WeaponCollection)(hashValue) IsNot Nothing Then
                    Dim item As New SavedWeapon()
                    item.Weapon = hashValue
                    ' Slot takes the weapon's ammo count and Tint takes its ammo in clip.
                    item.Slot = GetWeaponAmmo(GetWeaponByHash(GetPedWeapons(owner), hashValue))
                    item.Tint = GetWeaponAmmoInClip(GetWeaponByHash(GetPedWeapons(owner), hashValue))
                    record._history.Add(item)
                End If
            Next
        End Sub
    End Class
End Namespace
