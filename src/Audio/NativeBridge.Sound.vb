' Manages sound playback across three backends chosen by a persisted playback state, and wraps
' several game natives for animations, effects, ground height and distance. Sounds move between
' the ActiveSounds and PendingSounds lists. AddSound takes a matching record back out of
' PendingSounds for reuse, and ReleaseSounds frees the handle held by every record in both lists
' before clearing them. CurrentState decides which handle field is released. It is read from and
' written to the same INI section and key by GetStateLabel, SetState and CycleState.
Imports System.Media
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
    Partial Public Class NativeBridge

        ''' <summary>
        ''' Only the handle field for the current state is released and set to Nothing, so a record
        ''' created under a different state keeps its other handle. Each record is wrapped in its
        ''' own Try, so one failure does not stop the rest.
        ''' </summary>
        Public Shared Sub ReleaseSounds()
            ' Walks backwards so the index stays valid even if Activate changes the list's
            ' contents.
            For index As Integer = CountAudioTracks(ActiveSounds) - 1 To 0 Step -1
                Try
                    ActiveSounds(index).Activate(True)
                    If CurrentState = PlaybackState.WaveOut Then
                        RunDataTableStep(ActiveSounds(index).Entity)
                        ActiveSounds(index).Entity = Nothing
                    ElseIf CurrentState = PlaybackState.DirectShow Then
                        RunStepItem(ActiveSounds(index).Queue)
                        ActiveSounds(index).Queue = Nothing
                    ElseIf CurrentState = PlaybackState.MediaPlayer Then
                        CloseMediaPlayer(ActiveSounds(index).Player)
                        ActiveSounds(index).Player = Nothing
                    End If
                Catch ex As Exception
                End Try
            Next
            For index As Integer = PendingSounds.Count - 1 To 0 Step -1
                Try
                    PendingSounds(index).Activate(True)
                    If CurrentState = PlaybackState.WaveOut Then
                        RunDataTableStep(PendingSounds(index).Entity)
                        PendingSounds(index).Entity = Nothing
                    ElseIf CurrentState = PlaybackState.DirectShow Then
                        RunStepItem(PendingSounds(index).Queue)
                        PendingSounds(index).Queue = Nothing
                    ElseIf CurrentState = PlaybackState.MediaPlayer Then
                        CloseMediaPlayer(PendingSounds(index).Player)
                        PendingSounds(index).Player = Nothing
                    End If
                Catch ex As Exception
                End Try
            Next
            ' Both lists are emptied only after every record has been visited.
            ActiveSounds.Clear()
            ClearAudioTracks(PendingSounds)
        End Sub

        ''' <summary>
        ''' The path argument must hold a String or DirectCast throws. The player is returned so the
        ''' caller can stop it later.
        ''' </summary>
        Public Shared Function LoadPlayer(path As Object, Optional looping As Boolean = False) As SoundPlayer
            Dim player As New SoundPlayer(DirectCast(path, String))
            If looping Then
                PlaySoundLooping(player)
            Else
                ' SoundPlayer.Play loads and plays asynchronously, so this returns without waiting
                ' for the sound to finish.
                player.Play()
            End If
            Return player
        End Function

        Public Shared Function GetStateLabel() As String
            Dim label As String
            ' Reloads CurrentState from the INI on every call, using the in-memory value as the
            ' default. Calling this for a label can therefore change the state that ReleaseSounds
            ' acts on.
            CurrentState = CType(New App.Ini.IniFile("", DirectCast(GetSettingsFolder(), String)).ReadInt(DirectCast(GetText(3048), String), DirectCast(GetText(23538), String), CInt(CurrentState), True), PlaybackState)
            If CurrentState = PlaybackState.None Then
                label = DirectCast(GetText(23568), String)
            ElseIf CurrentState = PlaybackState.MediaPlayer Then
                label = Localization.StringTable.GetString(23636)
            ElseIf CurrentState = PlaybackState.WaveOut Then
                label = Localization.StringTable.GetString(23670)
            ElseIf CurrentState = PlaybackState.DirectShow Then
                label = DirectCast(GetText(23702), String)
            Else
                label = DirectCast(GetText(23770), String)
            End If
            Return label
        End Function

        Public Shared Sub SetState(state As PlaybackState)
            CurrentState = state
            ' Stored as the state's integer value under the same section and key that
            ' GetStateLabel reads.
            WriteIniValue(New App.Ini.IniFile("", DirectCast(GetSettingsFolder(), String)), GetText(3048), GetText(23538), IntToText(CInt(CurrentState)))
        End Sub

        Public Shared Sub CycleState()
            Dim ini As New App.Ini.IniFile("", DirectCast(GetSettingsFolder(), String))
            ' Steps to the next enum value, and wraps to MediaPlayer once the value passes
            ' DirectShow. For example, from DirectShow the step exceeds DirectShow and lands on
            ' MediaPlayer.
            CurrentState = CType(CurrentState + 1, PlaybackState)
            If CurrentState > PlaybackState.DirectShow Then
                CurrentState = PlaybackState.MediaPlayer
            End If
            WriteIniValue(ini, GetText(3048), Localization.StringTable.GetString(23538), IntToText(CInt(CurrentState)))
        End Sub

        Public Shared Sub UpdateVolume()
            ' IsRunning acts as a one-shot flag: only the first call after it is set rereads
            ' VolumeScale, and the current scale is the default if the key is absent.
            If IsRunning Then
                IsRunning = False
                VolumeScale = New App.Ini.IniFile("", DirectCast(GetSettingsFolder(), String)).ReadDouble(DirectCast(GetText(23794), String), DirectCast(GetText(1024), String), VolumeScale, True)
            End If
        End Sub

        Public Shared Sub LoadWaveFiles(folder As Object, Optional pattern As String = "*.wav")
            ' IsScanning makes this a one-shot scan, and it is cleared before any work so a
            ' failing scan is not retried.
            If IsScanning Then
                IsScanning = False
                Try
                    Dim files As String() = DirectCast(GetFilesMatching(folder, pattern), String())
                    For Each fileName As String In files
                        Try
                            ' Each file gets a non-positional record at volume 0.001 and range
                            ' 150. The per-file Try lets the remaining files load even if one
                            ' fails.
                            AddSound(fileName, GetCameraRotation(), False, 0.001, 150.0, False, False, 0.0)
                            ' Yields between files so loading a large folder does not stall a
                            ' single frame.
                            WaitFrames(0)
                        Catch ex As Exception
                        End Try
                    Next
                Catch ex As Exception
                End Try
            End If
        End Sub

        Public Shared Function GetOrAddSound(fileName As Object, target As Object, positional As Boolean, Optional volume As Double = 1.0, Optional range As Double = 150.0, Optional createNew As Boolean = False, Optional enabled As Boolean = False, Optional playDuration As Double = 0.0) As ActorRecord
            Dim result As ActorRecord
            ' A file name ending in one string-table suffix has that suffix replaced by another
            ' before the sound is looked up.
            If StringEndsWith(fileName, Localization.StringTable.GetString(23832)) Then
                fileName = ReplaceText(fileName, GetText(23832), GetText(23844))
            End If
            ' An invalid target yields Nothing, so callers must check the result before using it.
            If IsEntityValid(target) Then
                Dim record As ActorRecord = AddSound(fileName, GetEntityPosition(target), positional, volume, range, createNew, enabled, playDuration)
                ' Tag keeps the target so the record stays tied to the entity it was placed at.
                record.Tag = target
                result = record
            Else
                result = Nothing
            End If
            Return result
        End Function

        Public Shared Function AddSound(fileName As Object, position As Vector3, positional As Boolean, Optional volume As Double = 1.0, Optional range As Double = 150.0, Optional createNew As Boolean = False, Optional enabled As Boolean = False, Optional playDuration As Double = 0.0) As ActorRecord
            LoadVolumeScale()
            ' The requested volume is scaled by the loaded global scale, e.g. 0.8 requested with a
            ' scale of 0.5 becomes 0.4.
            volume *= VolumeScale
            Dim record As ActorRecord = Nothing
            ' Unless a new record is forced, the first pending record with the same source is
            ' reused and replays the clip at the new position.
            If Not createNew Then
                For Each item As ActorRecord In PendingSounds
                    If CompareStrings(item._source, fileName, False) = 0 Then
                        record = item
                        record.Duration = playDuration
                        record.PlayClip(DirectCast(fileName, String), position, False, volume, range)
                        Exit For
                    End If
                Next
            End If
            If record Is Nothing Then
                record = New ActorRecord(DirectCast(fileName, String), position, False, volume, range, createNew)
                record.Duration = playDuration
            Else
                ' A reused record leaves PendingSounds here, so it cannot be matched twice.
                PendingSounds.Remove(record)
            End If
            record.IsEnabled = enabled
            ' A positional sound is panned by the camera (ActorRecord.ComputeAngleFactor); the
            ' third argument above is the record's loop flag, which a sound from here never sets.
            record.IsEnabled2 = positional
            record.Position = position
            ' A track level of zero or below returns the record without setting its volume or
            ' refreshing it.
            If GetAudioTrackLevel(record) <= 0.0 Then
                Return record
            End If
            If record.GetVolume() <> 1.0 Then
                SetAudioTrackLevel(record, 1.0)
            End If
            ' Final volume is the scaled volume times the track level read back after the optional
            ' reset to 1.0, e.g. 0.4 × 1.0 gives 0.4.
            record.SetVolume(CSng(volume * GetAudioTrackLevel(record)))
            record.Refresh(False)
            Return record
        End Function

        Public Shared Sub PlayPedAnimation(target As Object, kind As AnimationKind)
            If IsEntityValid(target) Then
                ' Target is cast to Entity and then to Ped, so a non-Ped target throws here. The
                ' kind is passed as its integer value.
                If DirectCast(target, Entity).IsAlive Then
                    CallNative(CType(13590422653806206188UL, Hash), New InputArgument() {DirectCast(target, Ped), CInt(kind), 0, ToIntArg(0)})
                End If
            End If
        End Sub

        Public Shared Sub PlayEntityAnimation(target As Object)
            If DoesEntityExist(target) Then
                If IsEntityAlive2(target) Then
                    ' The boolean result of this native query picks which of two string-table
                    ' arguments is passed to the same animation native.
                    If [Function].Call(Of Boolean)(CType(7899137457135336006UL, Hash), New InputArgument() {ToPedArg(target)}) Then
                        CallNative(CType(3829013244756636440UL, Hash), New InputArgument() {ToPedArg(target), Localization.StringTable.GetString(23856), StringToInputArgument(Localization.StringTable.GetString(23878)), DirectCast(GetText(23918), String)})
                    Else
                        CallNative(CType(3829013244756636440UL, Hash), New InputArgument() {ToPedArg(target), DirectCast(GetText(23856), String), StringToInputArgument(Localization.StringTable.GetString(23966)), StringToInputArgument(Localization.StringTable.GetString(23918))})
                    End If
                End If
            End If
        End Sub

        Public Shared Sub PlayParticleEffect(position As Vector3, kind As EffectKind, damageScale As Double, cameraShake As Double, Optional visible As Boolean = True, Optional audible As Boolean = True, Optional owner As Entity = Nothing)
            ' Without an existing owner the effect uses the owner-less native. Otherwise the owner
            ' is passed as the first argument of a different native.
            If Not DoesEntityExist(owner) Then
                ' The visible flag is passed inverted, so visible = True sends False.
                CallNative(CType(16405817240112490924UL, Hash), New InputArgument() {ToFloatArg(position.X), position.Y, position.Z, ToIntArg(CInt(kind)), damageScale, ToBoolArg(audible), ToBoolArg(Not visible), DoubleToInputArgument(cameraShake)})
            Else
                CallNative(CType(1669324415570677779UL, Hash), New InputArgument() {owner, ToFloatArg(position.X), position.Y, ToFloatArg(position.Z), ToIntArg(CInt(kind)), DoubleToInputArgument(damageScale), ToBoolArg(audible), Not visible, DoubleToInputArgument(cameraShake)})
            End If
        End Sub

        Public Shared Function IsNearGround(target As Object, Optional maxDistance As Double = -1.0) As Boolean
            Dim result As Boolean
            Dim groundZ As New OutputArgument()
            ' The ground probe starts from a point derived from the target's position.
            Dim probe As Vector3 = GetProbePoint(DirectCast(target, Entity).Position)
            Dim found As Boolean = [Function].Call(Of Boolean)(CType(17762927292766151972UL, Hash), New InputArgument() {ToFloatArg(probe.X), ToFloatArg(probe.Y), ToFloatArg(probe.Z), groundZ})
            ' A maxDistance of zero or less, such as the default -1, skips the height check and
            ' returns the probe result directly.
            If maxDistance > 0.0 Then
                ' The height gap is measured from the player's character, not the target. For
                ' example, a character at Z 105 over ground at 100 with maxDistance 10 gives 5 ≤
                ' 10, so the probe result is kept.
                If AbsoluteValue(GetEntityPosition(DirectCast(GetPlayer(), GTA.Player).Character).Z - groundZ.GetResult(Of Double)()) <= maxDistance Then
                    result = found
                Else
                    result = False
                End If
            Else
                result = found
            End If
            Return result
        End Function

        Public Shared Function GetGroundHeight(position As Vector3) As Double
            Dim height As Double
            Dim groundZ As New OutputArgument()
            Dim point As Vector3 = position
            If [Function].Call(Of Boolean)(CType(17762927292766151972UL, Hash), New InputArgument() {ToFloatArg(point.X), point.Y, ToFloatArg(point.Z), groundZ}) Then
                height = groundZ.GetResult(Of Double)()
            Else
                ' If the ground query fails, a ray is cast from 200 units along the world up
                ' vector to 200 units along the world down vector from the point.
                Dim hit As Vector3 = GetRaycastHit(AddVectors(position, ScaleVector(GetWorldUp(), 200.0F)), AddVectors(position, GetWorldDownVector() * 200.0F), 1)
                ' A hit equal to the default zero vector is treated as no hit.
                If VectorsNotEqual(hit, Nothing) Then
                    height = hit.Z
                Else
                    ' -666.0 is the no-ground sentinel, and callers must test for it before using
                    ' the height.
                    height = -666.0
                End If
            End If
            Return height
        End Function

        Public Shared Function GetDistanceBetweenPoints(first As Vector3, second As Vector3) As Double
            Dim result As Double
            Dim distance As New OutputArgument()
            ' The native reports success as its return value and writes the distance to the output
            ' argument, which is read only on success.
            If [Function].Call(Of Boolean)(CType(18421367862894008795UL, Hash), New InputArgument() {ToFloatArg(first.X), ToFloatArg(first.Y), first.Z, ToFloatArg(second.X), ToFloatArg(second.Y), second.Z, distance}) Then
                result = distance.GetResult(Of Double)()
            Else
                ' The same -666.0 sentinel as GetGroundHeight marks a failed query.
                result = -666.0
            End If
            Return result
        End Function

    End Class
End Namespace
