' Wraps game native calls and debug overlays as shared helpers on the audio bridge class. Most
' methods convert the caller's values through the class's To...Arg and DoubleToInputArgument
' helpers into an InputArgument array and pass it with a fixed hash to CallNative or
' Function.Call. Several methods share class-level state: _eventStamp for IsWithinTimeout,
' _eventData and _lastSpawnTime for the hidden prop, _observerNames and _menu for
' RefreshMenuEntries, and _blockRecordList for the markers. GetPropPosition only reads _eventData,
' so it depends on TrySpawnProp having created that prop first.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
    Partial Public Class NativeBridge

        ''' <summary>
        ''' Uses the same hash as SendIntPairCommand but with entity arguments: source goes through
        ''' ToEntityArg, while target is cast straight to Entity, so a non-Entity target throws
        ''' InvalidCastException before any call is made.
        ''' </summary>
        Public Shared Sub ApplyEntityEffect(ByVal source As Object, ByVal target As Object, Optional ByVal enabled As Boolean = True)
            CallNative(CType(11907189013180015946UL, Hash), New InputArgument() {ToEntityArg(source), CType(target, Entity), ToBoolArg(enabled)})
        End Sub

        Public Shared Sub SendIntPairCommand(ByVal first As Integer, ByVal second As Integer, Optional ByVal enabled As Boolean = True)
            ' Same native hash as ApplyEntityEffect, here given two plain integers instead of
            ' entity handles.
            CallNative(CType(11907189013180015946UL, Hash), New InputArgument() {ToIntArg(first), ToIntArg(second), ToBoolArg(enabled)})
        End Sub

        ''' <summary>
        ''' Returns True while either look-behind control is held and for timeoutMs after release,
        ''' because every held check refreshes _eventStamp. With the default 200, a release at time
        ''' T keeps it True until about T+200 ms.
        ''' </summary>
        Public Shared Function IsWithinTimeout(Optional ByVal timeoutMs As Integer = 200) As Boolean
            If IsControlHeld(ControlId.LookBehind) OrElse IsControlHeld(ControlId.VehicleLookBehind) Then
                _eventStamp = Now
            End If
            Dim current As DateTime = GetNow()
            Dim elapsed As TimeSpan = current.Subtract(_eventStamp)
            ' The comparison is strict, so exactly timeoutMs elapsed gives False, and a timeoutMs
            ' of 0 gives False whenever elapsed is not negative.
            Return elapsed.TotalMilliseconds < timeoutMs
        End Function

        ''' <summary>
        ''' The native call with position and radius always runs; apply only decides whether the
        ''' clamp pass over nearby vehicles follows.
        ''' </summary>
        Public Shared Sub RepairNearbyVehicles(ByVal position As Vector3, ByVal radius As Double, Optional ByVal apply As Boolean = True)
            CallNative(CType(390276194669331103UL, Hash), New InputArgument() {ToFloatArg(position.X), ToFloatArg(position.Y), ToFloatArg(position.Z), DoubleToInputArgument(radius)})
            If Not apply Then
                Return
            End If
            Dim vehicles As Vehicle() = GetNearbyVehicles(position, CSng(radius))
            For index As Integer = 0 To vehicles.Length - 1
                Dim car As Vehicle = vehicles(index)
                ' Each vehicle has its own Try, so an exception on one is dropped and the loop
                ' goes on with the rest.
                Try
                    If IsEntityValid(car) Then
                        ' Only negative engine and petrol-tank health is raised to 0; an engine
                        ' health of -400 becomes 0, while 0 and above stay unchanged.
                        If car.EngineHealth < 0 Then
                            SetVehicleEngineHealth(car, 0)
                        End If
                        If GetPetrolTankHealth(car) < 0 Then
                            car.PetrolTankHealth = 0
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        End Sub

        Public Shared Sub AnimateEntityTowards(ByVal target As Object, ByVal destination As Vector3, Optional ByVal speed As Double = 200, Optional ByVal maxSpeed As Double = 200, Optional ByVal startValue As Double = 0, Optional ByVal endValue As Double = 1, Optional ByVal stepValue As Double = 0.2)
            ' direction points from destination toward the entity's current position and has
            ' length one.
            Dim direction As Vector3 = NormalizeVector(SubtractVectors(GetEntityPosition(target), destination))
            ' The loop visits t = 0, 0.2, 0.4 and so on up to endValue, so the first point is the
            ' destination itself and later points lie up to one unit toward the entity.
            For t As Double = startValue To endValue Step stepValue
                Dim point As Vector3 = AddVectors(destination, ScaleVector(direction, CSng(t)))
                ' Each point goes through a native that returns an adjusted Vector3, and only that
                ' adjusted point, with speed and maxSpeed, is passed to the second native.
                Dim adjusted As Vector3 = GTA.Native.Function.Call(Of Vector3)(CType(2482816124249826099UL, Hash), New InputArgument() {VehicleToInputArgument(target), ToFloatArg(point.X), ToFloatArg(point.Y), ToFloatArg(point.Z)})
                GTA.Native.Function.Call(CType(11663533030030266153UL, Hash), New InputArgument() {VehicleToInputArgument(target), ToFloatArg(adjusted.X), ToFloatArg(adjusted.Y), ToFloatArg(adjusted.Z), speed, DoubleToInputArgument(maxSpeed), ToIntArg(1)})
            Next
        End Sub

        Public Shared Sub ApplyImpulse(ByVal target As Object, ByVal position As Vector3, Optional ByVal speed As Double = 200, Optional ByVal maxSpeed As Double = 200)
            ' One call of the second native from AnimateEntityTowards, aimed directly at position
            ' without the adjustment step.
            CallNative(CType(11663533030030266153UL, Hash), New InputArgument() {VehicleToInputArgument(target), ToFloatArg(position.X), ToFloatArg(position.Y), ToFloatArg(position.Z), DoubleToInputArgument(speed), DoubleToInputArgument(maxSpeed), ToIntArg(1)})
        End Sub

        ''' <summary>
        ''' Each channel moves the fraction amount of the way from current toward target, and the
        ''' result is written back through ByRef. Red 100, target 200 and amount 0.25 give 125;
        ''' amount 1 reaches target, and 0 keeps current. Amounts outside 0 to 1 can push a channel
        ''' past 0 to 255, and FromArgb then throws ArgumentException.
        ''' </summary>
        Public Shared Sub BlendColor(ByVal target As System.Drawing.Color, ByRef current As System.Drawing.Color, ByVal amount As Double)
            Dim alpha As Double = current.A
            Dim red As Double = current.R
            Dim green As Double = current.G
            Dim blue As Double = current.B
            alpha += (target.A - alpha) * amount
            red += (target.R - red) * amount
            green += (target.G - green) * amount
            blue += (target.B - blue) * amount
            ' Only alpha goes through RoundValue; the other channels use CInt, which rounds halves
            ' to even, so 126.5 becomes 126 and 127.5 becomes 128.
            current = Drawing.Color.FromArgb(CInt(RoundValue(alpha)), CInt(red), CInt(green), CInt(blue))
        End Sub

        Public Shared Function CreatePropAt(Optional ByVal delay As Short = 0, Optional ByVal position As Vector3 = Nothing) As Prop
            Dim propModel As New Model(CStr(GetText(4306)))
            propModel.Request()
            ' An omitted position is a zero Vector3, so passing the origin also selects a point
            ' from GetRandomSpawnPoint(15, 15, True).
            If AreVectorsEqual(position, New Vector3()) Then
                position = GetRandomSpawnPoint(15, 15, True)
            End If
            Dim created As Object = CreateProp(propModel, position, False, False)
            ' A negative delay skips the wait; zero or more waits that many frames after the prop
            ' is created.
            If delay >= 0 Then
                WaitFrames(delay)
            End If
            Return CType(created, Prop)
        End Function

        Public Shared Function TrySpawnProp() As Boolean
            ' A new prop is created only when _eventData is not a valid entity and more than 200
            ' ms have passed since the last attempt.
            If Not IsEntityValid(_eventData) Then
                Dim current As DateTime = Now
                Dim elapsed As TimeSpan = current.Subtract(_lastSpawnTime)
                If elapsed.TotalMilliseconds > 200 Then
                    _lastSpawnTime = Now
                    Dim propModel As New Model(CStr(GetText(4306)))
                    propModel.Request()
                    ' The spawn point is the world-down vector scaled by 50 to 100; a NextDouble
                    ' of 0.5 gives 75 units along that vector.
                    _eventData = World.CreateProp(propModel, ScaleVector(GetWorldDownVector(), CSng(50 + 50 * CType(GetSharedRandom(), Random).NextDouble())), False, False)
                    WaitFrames(0)
                End If
            End If
            ' On every call where the prop exists it is frozen again, its rotation is zeroed, it
            ' is made visible and its alpha is set to 0. The result reports existence, not whether
            ' a spawn happened on this call.
            Dim valid As Boolean = DoesEntityExist(_eventData)
            If valid Then
                SetEntityFrozen2(_eventData, True)
                SetEntityRotation(_eventData, GetZeroVector())
                If Not IsEntityVisible2(_eventData) Then
                    SetEntityVisible(_eventData, True)
                End If
                CType(_eventData, Entity).Alpha = 0
            End If
            Return valid
        End Function

        Public Shared Function GetPropPosition(ByVal offset As Vector3) As Vector3
            Return GetEntityOffsetFromWorld(_eventData, offset)
        End Function

        Public Shared Function IsPlayerNear(ByVal position As Vector3, Optional ByVal healthLimit As Integer = 300, Optional ByVal range As Integer = 10) As Boolean
            ' The distance test only runs when the player ped's max health is below healthLimit. A
            ' max health of 200 with the default 300 checks for within 10 units; a max health of
            ' 300 or more returns False wherever the player is.
            If GetPedMaxHealth(GetPlayerCharacter(Game.Player)) < healthLimit Then
                Dim playerPosition As Vector3 = GetEntityPosition(GetPlayerCharacter(GetPlayer()))
                Return playerPosition.DistanceTo(position) < range
            End If
            Return False
        End Function

        Public Shared Sub RefreshMenuEntries()
            Dim entries As New List(Of String)()
            ' Reads one native flag on the player ped for each index from 0 to 256, which is 257
            ' values, and stores them as strings.
            For index As Integer = 0 To 256
                Dim flag As Boolean = GTA.Native.Function.Call(Of Boolean)(CType(9143768600959694099UL, Hash), New InputArgument() {CType(GetPlayerCharacter(Game.Player), Ped), ToIntArg(index), ToIntArg(1)})
                entries.Add(CStr(flag))
            Next
            ' Holding C shows a subtitle, clears the baseline and waits, so the check below stores
            ' the current flags as the new baseline.
            If IsKeyDown(System.Windows.Forms.Keys.C) Then
                ShowSubtitleText(GetText(25042))
                ClearStringList(_observerNames)
                WaitFrames(1000)
            End If
            If StringListCount(_observerNames) = 0 Then
                _observerNames.AddRange(entries)
            End If
            ' Walks backward so that RemoveStringAt does not shift indexes not yet visited.
            ' Unchanged entries are removed, and changed ones are rewritten to show their index,
            ' new value and baseline value.
            For index As Integer = StringListCount(entries) - 1 To 0 Step -1
                If CompareStrings(entries(index), _observerNames(index), False) <> 0 Then
                    entries(index) = CStr(index) & CStr(GetText(25084)) & entries(index) & Localization.StringTable.GetString(25102) & _observerNames(index)
                Else
                    RemoveStringAt(entries, index)
                End If
            Next
            ' The menu is created once and reused, and each call adds a new page before listing
            ' the changed entries.
            If _menu Is Nothing Then
                _menu = New Overlay.Menu(Localization.StringTable.GetString(25128), False, False)
            End If
            DirectCast(_menu, Overlay.Menu).AddPage()
            For index As Integer = 0 To StringListCount(entries) - 1
                DirectCast(_menu, Overlay.Menu).AddOption(CStr(index), entries(index), "", -1, False, Nothing)
            Next
            DirectCast(_menu, Overlay.Menu).RestoreSelection()
            DrawOverlayMenu(_menu)
        End Sub

        Private Shared Sub ProcessEntries()
            For Each entry As ActiveEntry In _blockRecordList
                ' Draws each stored label at its position with a fixed 0.3 value.
                DrawMarker(entry._label, entry._position, New Vector2(), New System.Drawing.Color(), True, True, 0.3, 0, True)
            Next
        End Sub

        Public Shared Sub AddEntry(ByVal position As Vector3, Optional ByVal label As String = "x")
            If DebugEnabled Then
                Dim entry As New ActiveEntry(position, label)
                ' Acts only when DebugEnabled; once the list holds more than _blockIdShort items,
                ' the oldest item at index 0 is removed.
                If _blockRecordList.Count > _blockIdShort Then
                    RemoveActiveEntryAt(_blockRecordList, 0)
                End If
            End If
        End Sub

        Public Shared Sub ClearEntries()
            ClearActiveEntryList(_blockRecordList)
        End Sub

        Public Shared Sub ExplodeEntity(ByVal target As Object, Optional ByVal force As Vector3 = Nothing, Optional ByVal scale As Double = 1, Optional ByVal explosion As ExplosionType = CType(36, ExplosionType))
            ' If any of the three native checks on target returns True, the method returns before
            ' any detach or force is applied.
            If GTA.Native.Function.Call(Of Boolean)(CType(12782111407971274001UL, Hash), New InputArgument() {ToEntityArg(target)}) Then
                Return
            End If
            If GTA.Native.Function.Call(Of Boolean)(CType(2786199138849258315UL, Hash), New InputArgument() {CType(target, Entity)}) Then
                Return
            End If
            If GTA.Native.Function.Call(Of Boolean)(CType(14938748105593315532UL, Hash), New InputArgument() {ToEntityArg(target)}) Then
                Return
            End If
            ' An omitted force is a zero Vector3 and is replaced by WorldUp, so scale 2 gives (0,
            ' 0, 2).
            If force = New Vector3() Then
                force = Vector3.WorldUp
            End If
            DetachEntity(target)
            CType(target, Entity).ApplyForce(force * CSng(scale))
            Dim velocity As Vector3 = GetEntityVelocity(target)
            ' A second force is applied through ApplyEntityForce only when the velocity after the
            ' first force is exactly zero.
            If velocity.Length() <> 0 Then
                Return
            End If
            SetEntityVelocity(target, Vector3.Zero)
            ApplyEntityForce(target, ScaleVector(force, CSng(scale)))
        End Sub

        Public Shared Function IsFacingTarget(ByVal target As Object, Optional ByVal rotation As Vector3 = Nothing) As Boolean
            Try
                ' A zero rotation is replaced by the entity's own rotation, so a true zero
                ' rotation cannot be passed in.
                If rotation = New Vector3() Then
                    rotation = CType(target, Entity).Rotation
                End If
                Dim ahead As Vector3 = GetEntityPosition(target) + NormalizeVector(CType(target, Entity).Velocity)
                Dim front As Vector3 = AddVectors(CType(target, Entity).Position, RotationToDirection(rotation))
                Dim back As Vector3 = CType(target, Entity).Position - DirectionFromRotation(rotation)
                ' Compares a point one unit along the normalized velocity with points one unit
                ' ahead and behind along the rotation, and returns True when it lies nearer the
                ' front point. Any exception, such as a target that is not an Entity, gives False.
                If ahead.DistanceTo(front) < ahead.DistanceTo(back) Then
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        Public Shared Function TryRegisterTask(ByVal value As Object) As Boolean
            ' Reports failure through the return value instead of throwing, so callers must check
            ' it.
            Dim registered As Boolean
            Try
                Dim host As New Scripts2.ScriptHost()
                OpenMediaFile(host, value)
                ' The host is kept only when OpenMediaFile succeeded; any exception gives False.
                _entities.Add(host)
                registered = True
            Catch ex As Exception
                registered = False
            End Try
            Return registered
        End Function

    End Class
End Namespace
