' Holds shared per-frame bookkeeping on NativeBridge for tracked ped groups, vehicle occupants, a
' timing log and sound playback. Tracked groups live in the shared _pickupRecords list and timed
' items in _doorRecords, and RefreshTrackedPeds walks both lists, dropping any group whose step
' throws. The timing log is kept in two parallel lists, _doorNames and _doorLabels. LogElapsed
' fills them against the stamp set by ResetTimer, and ShowLogOverlay draws them, so entries at the
' same index belong together. ReleaseAudioClips sorts ActiveSounds by track state, and
' GetSoundPlayer replaces the single SoundPlayer held in _actorTarget.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
    Partial Public Class NativeBridge

        ''' <summary>
        ''' With a valid owner this returns a new list of only the groups whose Gunner has the
        ''' owner's handle. With no owner or an invalid one it returns _pickupRecords itself, so a
        ''' caller changing that result changes the shared list.
        ''' </summary>
        Public Shared Function GetTrackedPedsFor(Optional ByVal owner As Ped = Nothing) As List(Of PedGroup)
            If IsEntityValid(owner) Then
                Dim result As New List(Of PedGroup)

                For Each item As PedGroup In _pickupRecords
                    ' The Gunner is checked for validity before its Handle is read, so groups
                    ' whose gunner is gone are skipped instead of throwing.
                    If IsEntityValid(item.Gunner) AndAlso item.Gunner.Handle = owner.Handle Then
                        result.Add(item)
                    End If
                Next

                Return result
            End If

            Return _pickupRecords
        End Function

        Public Shared Sub ClearEntriesFor(ByVal target As Object)
            ' The loop walks backwards, so an entry removed at the current index does not shift
            ' entries still to be visited. Each entry's exception is swallowed so one bad entry
            ' cannot stop the rest.
            For index As Integer = CountCueItems(_pickupRecords) - 1 To 0 Step -1
                Try
                    If DoesEntityExist(target) Then
                        If GetEntityHandle(target) = GetEntityHandle(_pickupRecords(index).Gunner) Then
                            _pickupRecords(index).Run(CStr(3))
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        End Sub

        Public Shared Sub RegisterTrackedPed(ByVal owner As Object, ByVal target As Object, ByVal mode As SpawnMode, Optional ByVal intensity As Integer = 100, Optional ByVal lastIndex As Integer = -1, Optional ByVal duration As Integer = 5000)
            Try
                ' owner and target must be Entity instances. A failed cast or constructor
                ' exception is swallowed, and nothing reaches the caller.
                Dim group As New PedGroup(CType(owner, Entity), CType(target, Entity), mode) With {
                    .Intensity = intensity,
                    .LastIndex = lastIndex,
                    .Duration = duration
                }
            Catch ex As Exception
            End Try
        End Sub

        Public Shared Sub RefreshTrackedPeds(ByVal maxAttempts As Object)
            Dim index As Short
            ' The index is a Short, so the count must fit in that range. An empty list gives -1 To
            ' 0, which runs no iterations.
            For index = CShort(CountCueItems(_pickupRecords) - 1) To 0 Step -1
                Try
                    _pickupRecords(index).MaxAttempts = ConvertToInt(maxAttempts)
                    TriggerCueItem(_pickupRecords(index))
                Catch ex As Exception
                    ' The exception message is stored on the failing group before it is removed.
                    ' The backward walk keeps the remaining indices valid.
                    SetCueItemText(_pickupRecords(index), GetExceptionMessage(ex))
                    RemoveCueItemAt(_pickupRecords, index)
                End Try
            Next

            Dim watcherIndex As Short
            ' Failures in timed items are ignored, and those items stay in _doorRecords.
            For watcherIndex = CShort(CountTimedItems(_doorRecords) - 1) To 0 Step -1
                Try
                    RunTimedItem(_doorRecords(watcherIndex))
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Probes seats -1 (the driver in VehicleSeat) through 8 in order, so the result follows
        ''' seat order. Empty seats yield invalid peds, which are skipped. car must be a Vehicle or
        ''' the cast throws.
        ''' </summary>
        Public Shared Function GetPedsInVehicle(ByVal car As Object) As List(Of Ped)
            Dim result As New List(Of Ped)
            Dim occupant As Ped = Nothing
            Dim seat As Short = -1
            Do
                occupant = CType(car, Vehicle).GetPedOnSeat(CType(seat, VehicleSeat))
                If IsEntityValid(occupant) Then
                    result.Add(occupant)
                End If
                seat += 1S
            Loop While seat <= 8S
            Return result
        End Function

        Public Shared Sub RunCrowdTasks(ByVal car As Object, ByVal target As Object, ByVal weapon As WeaponHash)
            Dim member As Ped = Nothing
            Dim outArg As OutputArgument
            Dim groupId As Integer
            Dim carModel As Model
            Dim aimPoint As Vector3

            If DoesEntityExist(car) Then
                For Each member In GetPedsInVehicle(car)
                    If DoesEntityExist(member) AndAlso IsEntityAlive2(member) Then
                        member.Task.ClearAll()
                        outArg = New OutputArgument()
                        ClearAllTasks(member.Task)
                        ' The integer read back from this call's output argument is used by the
                        ' last two native calls for this member, so it must be read first.
                        CallNative(CType(16754879640974778667UL, Hash), New InputArgument() {outArg})
                        groupId = outArg.GetResult(Of Integer)()
                        CallNative(CType(15266022280670526978UL, Hash), New InputArgument() {ToIntArg(0), VehicleToInputArgument(car), ToIntArg(4096)})
                        SetPedCanRagdoll(member, True)

                        ' A weapon of 0 means no weapon is given. Otherwise the member gets 1000
                        ' rounds of it.
                        If weapon <> 0 Then
                            GiveWeapon(GetPedWeapons(member), weapon, 1000, True, True)
                        End If

                        carModel = GetEntityModel(car)
                        If carModel.IsHelicopter Then
                            ' The point is 50 units along the member's facing direction, passed
                            ' through DropToGround, then raised 2 units. For example, a member at
                            ' the origin facing +Y gives (0, 50, groundZ + 2).
                            aimPoint = AddVectors(DropToGround(GetEntityPosition(member) + ScaleVector(DirectionFromRotation(member.Rotation), 50.0F)), ScaleVector(Vector3.WorldUp, 2.0F))
                            Dim watcher As New PedWatcher(member, aimPoint)
                        End If

                        If IsEntityValid(target) Then
                            GTA.Native.Function.Call(CType(17394841866481616004UL, Hash), ToIntArg(0), ToEntityArg(target), 0, ToIntArg(16))
                        End If

                        CallNative(CType(4172351724727787723UL, Hash), New InputArgument() {ToIntArg(groupId)})
                        CallNative(CType(6537601060411640379UL, Hash), New InputArgument() {ToPedArg(member), groupId})
                    End If
                Next
            End If
        End Sub

        Public Shared Function GetSmoothedRatio() As Double
            ' Each call moves _doorTimer 10% of the way toward FrameDelta. For example, 0.02 with
            ' a FrameDelta of 0.03 becomes 0.021. Because / always divides as Double, a zero
            ' _doorTimer gives Infinity or NaN instead of an exception.
            _doorTimer += (FrameDelta - _doorTimer) * 0.1
            Return _doorIdShort / _doorTimer
        End Function

        Public Shared Function GetPrimaryLog() As List(Of String)
            ' Returns the live list rather than a copy. The same holds for GetSecondaryLog.
            Return _doorNames
        End Function

        Public Shared Function GetSecondaryLog() As List(Of String)
            Return _doorLabels
        End Function

        Public Shared Sub ResetTimer()
            ' Sets the base stamp that LogElapsed measures from. _doorCount is also zeroed by
            ' ShowLogOverlay.
            _doorStamp = GetNow()
            _doorCount = 0
        End Sub

        Public Shared Sub FlushLogs()
            ResetCachedState()
            ' Both lists are cleared together so they stay index-aligned.
            ClearStringList(_doorNames)
            ClearStringList(_doorLabels)
        End Sub

        Public Shared Sub LogElapsed(Optional ByVal label As String = "", Optional ByVal resetStamp As Boolean = True)
            Dim current As Date = GetNow()
            Dim timeSpan As TimeSpan = current.Subtract(_doorStamp)
            Dim totalMilliseconds As Double = timeSpan.TotalMilliseconds

            ' The stamp is reset before the threshold check, so intervals too short to log still
            ' restart the clock.
            If resetStamp Then
                _doorStamp = GetNow()
            End If

            ' Intervals under 2 ms are dropped. Otherwise both lists get one entry each, keeping
            ' them aligned.
            If totalMilliseconds < 2.0 Then Return

            ' ShowLogOverlay reads the number back from the text before the first space, so the
            ' formatted milliseconds must stay first.
            _doorNames.Add(ConcatThreeStrings(FormatDouble(totalMilliseconds), Localization.StringTable.GetString(23510), FormatFloat(GetGameFps())))
            _doorLabels.Add(label)
        End Sub

        Public Shared Sub ShowLogOverlay(ByVal detailed As Boolean, Optional ByVal writeToLog As Boolean = False)
            Dim y As Double = 0.1
            Dim lastIndex As Integer = StringListCount(_doorNames) - 1

            ' y advances 0.02 per entry even when nothing is drawn, so each row keeps its index
            ' position. For example, entry 3 is drawn at y 0.16.
            For i As Integer = 0 To lastIndex
                Dim ms As Double = 0.0
                Dim parts As String() = DirectCast(SplitString(_doorNames(i), New Char() {" "c}), String())

                If parts.Count() > 0 Then
                    ' CDbl on the leading text throws if it does not parse, and nothing here
                    ' catches it.
                    ms = CDbl(parts(0))
                End If

                Dim text As String = ""

                ' Non-detailed mode shows every entry. Detailed mode skips entries whose value is
                ' 0 or less and uses the formatted number and index.
                If Not detailed Then
                    text = ConcatStringArray(New String() {_doorLabels(i), GetText(23530), CStr(i), GetText(1658), CStr(ms)})
                ElseIf Not (ms <= 0.0) Then
                    text = ConcatStringArray(New String() {_doorLabels(i), GetText(23530), IntToText(i), GetText(1658), FormatDouble(ms)})
                End If

                If text <> "" Then
                    Overlay.Menu.DrawText(text, 0.85, y, Nothing, False, True, 0.3, 0, True, 80)
                    If writeToLog Then
                        WriteLog(text, True, True, True, "", 0)
                    End If
                End If

                y += 0.02
            Next

            _doorCount = 0
        End Sub

        Public Shared Sub ReleaseAudioClips()
            ' Walks backwards so RemoveAudioTrackAt does not cause the next track to be skipped.
            For index As Integer = ActiveSounds.Count - 1 To 0 Step -1
                Try
                    ' Ready or faded tracks are activated and kept. Paused tracks are left
                    ' untouched. Every other branch removes the track from ActiveSounds, once: the
                    ' stop (Activate) leaves the lists to the branch.
                    If IsAudioTrackReady(ActiveSounds(index)) OrElse ActiveSounds(index).IsFaded Then
                        ActivateAudioTrack(ActiveSounds(index))
                    ElseIf ActiveSounds(index).IsPaused Then
                    ElseIf CurrentState = PlaybackState.Detached Then
                        If ActiveSounds(index).IsPlaying Then
                            RunDataTableStep(ActiveSounds(index).Entity)
                            ActiveSounds(index).DetachAll()
                        ElseIf ActiveSounds(index).IsLoaded Then
                            ActiveSounds(index).Activate(False)
                        Else
                            PendingSounds.Add(ActiveSounds(index))
                        End If
                        RemoveAudioTrackAt(ActiveSounds, index)
                    ElseIf ActiveSounds(index).IsPlaying Then
                        ' Only the Stopped state closes the player. Here it closes before
                        ' Activate(False), while the loaded branch closes after it.
                        If CurrentState = PlaybackState.Stopped Then
                            CloseMediaPlayer(ActiveSounds(index).Player)
                        End If
                        ActiveSounds(index).Activate(False)
                        RunStepItem(ActiveSounds(index).Queue)
                        RunAudioTrackUpdate(ActiveSounds(index))
                        RemoveAudioTrackAt(ActiveSounds, index)
                    ElseIf ActiveSounds(index).IsLoaded Then
                        ActiveSounds(index).Activate(False)
                        If CurrentState = PlaybackState.Stopped Then
                            CloseMediaPlayer(ActiveSounds(index).Player)
                        End If
                        RemoveAudioTrackAt(ActiveSounds, index)
                    Else
                        ActiveSounds(index).Activate(False)
                        PendingSounds.Add(ActiveSounds(index))
                        RemoveAudioTrackAt(ActiveSounds, index)
                    End If
                Catch ex As Exception
                End Try
            Next
        End Sub

        Public Shared Function GetSoundPlayer(ByVal path As Object, Optional ByVal looping As Boolean = False) As System.Media.SoundPlayer
            ' The previous player is stopped and disposed before it is replaced. Any failure there
            ' is ignored, and the field is cleared anyway.
            If _actorTarget IsNot Nothing Then
                Try
                    StopSoundPlayer(_actorTarget)
                    DirectCast(_actorTarget, System.ComponentModel.Component).Dispose()
                Catch ex As Exception
                End Try
                _actorTarget = Nothing
            End If

            ' The returned player is the one kept in _actorTarget, and the next call disposes it,
            ' so callers should not keep using it after calling again.
            _actorTarget = New System.Media.SoundPlayer(CStr(path))

            If looping Then
                PlaySoundLooping(_actorTarget)
            Else
                PlaySoundPlayer(_actorTarget)
            End If

            Return DirectCast(_actorTarget, System.Media.SoundPlayer)
        End Function

    End Class
End Namespace
