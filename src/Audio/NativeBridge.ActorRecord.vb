' ActorRecord wraps one sound whose source lives in one of three engines, and its playback methods
' branch on NativeBridge.CurrentState so that only the Entity, Queue or Player field for the
' active engine is touched. Refresh starts a source and sets the _isDisposed flag, and IsFinished
' then calls ApplyState, which consumes that flag once and may restart the source from its
' beginning. Activate stops the source and can move the record from ActiveSounds to PendingSounds.
' Clear2 stops and releases the source and sets its field to Nothing, after which IsBusy reports
' False. Many methods swallow exceptions, so a failing engine call leaves state as it stood at the
' point of failure.
Namespace Audio
Partial Public Class NativeBridge

    Partial Public Class ActorRecord

        ''' <summary>
        ''' Removes the first matching source of the active engine from the shared list.
        ''' </summary>
        Public Sub DetachAll()
            ' Walks _entities from the last index down and removes only the highest-index item
            ' that is the same object, compared by reference with Is, as this record's source for
            ' the active engine, then stops. An empty list skips the loop, and a failure at one
            ' index is swallowed so the scan moves on to the next lower index.
            For index As Integer = CountSources(NativeBridge._entities) - 1 To 0 Step -1
                Try
                    If NativeBridge.CurrentState = NativeBridge.PlaybackState.Scripted Then
                        If NativeBridge._entities(index) Is Entity Then
                            RemoveSourceAt(NativeBridge._entities, index)
                            Exit For
                        End If
                    ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Clip Then
                        If NativeBridge._entities(index) Is Queue Then
                            RemoveSourceAt(NativeBridge._entities, index)
                            Exit For
                        End If
                    ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Native Then
                        If NativeBridge._entities(index) Is Player Then
                            RemoveSourceAt(NativeBridge._entities, index)
                            Exit For
                        End If
                    End If
                Catch eh As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Restarts playback once after a pending state change.
        ''' </summary>
        Private Sub ApplyState()
            ' Refresh sets this flag on each successful start, so the body runs at most once per
            ' start. It clears the flag first, and only when IsPaused is set and a source is
            ' present does Refresh(True) rewind, restart and set the flag again.
            If _isDisposed Then
                _isDisposed = False
                If NativeBridge.CurrentState = NativeBridge.PlaybackState.Scripted Then
                    If IsPaused AndAlso Entity IsNot Nothing Then
                        Refresh(True)
                    End If
                ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Clip Then
                    If IsPaused AndAlso Queue IsNot Nothing Then
                        Refresh(True)
                    End If
                ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Native Then
                    If IsPaused AndAlso Player IsNot Nothing Then
                        Refresh(True)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Checks whether the active engine holds a source.
        ''' </summary>
        Public Function IsBusy() As Boolean
            ' Only the field for the current engine is checked. A native Player must also pass
            ' PlayerHasAudio, and an unrecognised state counts as not busy.
            If NativeBridge.CurrentState = NativeBridge.PlaybackState.Scripted Then
                Return Entity IsNot Nothing
            ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Clip Then
                Return Queue IsNot Nothing
            ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Native Then
                Return Player IsNot Nothing AndAlso PlayerHasAudio(Player)
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Starts playback.
        ''' </summary>
        ''' <param name="first">Whether playback starts from the beginning.</param>
        Public Sub Refresh(first As Boolean)
            Try
                ' When first is True, the scripted source gets ApplySourceValue(Entity, 0) and
                ' Play is not called. Otherwise Play runs with Duration unless IsFaded is set.
                If NativeBridge.CurrentState = NativeBridge.PlaybackState.Scripted Then
                    If Entity IsNot Nothing Then
                        If first Then
                            ApplySourceValue(Entity, 0)
                        ElseIf Not IsFaded Then
                            CType(Entity, Scripts2.ScriptHost).Play(True, Duration)
                        End If
                        ' _startedAt and the flag are set only when a source exists and the start
                        ' calls returned without throwing, because an exception jumps past them to
                        ' the empty Catch.
                        _startedAt = GetCurrentTime()
                        _isDisposed = True
                    End If
                ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Clip Then
                    If Queue IsNot Nothing Then
                        If first Then
                            CType(Queue, NativeBridge.AudioClip).SetPositionMs(0)
                        End If
                        ' Reset(True) runs on every call, so a clip continues from its current
                        ' position unless first rewound it to 0 ms just above.
                        CType(Queue, NativeBridge.AudioClip).Reset(True)
                        _startedAt = GetCurrentTime()
                        _isDisposed = True
                    End If
                ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Native Then
                    If Player IsNot Nothing Then
                        If first Then
                            ' New TimeSpan(0) is a zero position, which rewinds the player before
                            ' PlayPlayer.
                            SetPlayerPosition(Player, New TimeSpan(0))
                        End If
                        PlayPlayer(Player)
                        _startedAt = GetCurrentTime()
                        _isDisposed = True
                    End If
                End If
            Catch eh As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Pauses playback.
        ''' </summary>
        Public Sub Pause3()
            Try
                ' Each engine gets its own call: StartSource for the scripted source, StartQueue
                ' for the clip and PausePlayer for the native player. When the source is missing,
                ' nothing happens.
                If NativeBridge.CurrentState = NativeBridge.PlaybackState.Scripted Then
                    If Entity IsNot Nothing Then
                        StartSource(Entity)
                    End If
                ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Clip Then
                    If Queue IsNot Nothing Then
                        StartQueue(Queue)
                    End If
                ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Native Then
                    If Player IsNot Nothing Then
                        PausePlayer(Player)
                    End If
                End If
            Catch eh As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Moves playback to the given value.
        ''' </summary>
        Public Sub SetVolume(volume As Double)
            Try
                ' The argument is used as a position, not a level. It goes unchanged to SeekTo for
                ' scripted sources, as whole milliseconds through SetPositionMs for clips, and as
                ' TimeSpan ticks of 100 nanoseconds for the native player. So a rounded value of
                ' 1500 means 1500 ms on a clip but 0.15 ms on the player.
                If NativeBridge.CurrentState = NativeBridge.PlaybackState.Scripted Then
                    If Entity IsNot Nothing Then
                        CType(Entity, Scripts2.ScriptHost).SeekTo(volume)
                    End If
                ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Clip Then
                    If Queue IsNot Nothing Then
                        CType(Queue, NativeBridge.AudioClip).SetPositionMs(CInt(RoundValue(volume)))
                    End If
                ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Native Then
                    If Player IsNot Nothing Then
                        SetPlayerPosition(Player, New TimeSpan(CLng(RoundValue(volume))))
                    End If
                End If
            Catch eh As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Stops playback.
        ''' </summary>
        ''' <param name="release">Whether the record moves from the active to the pending list.</param>
        Public Sub Activate(Optional release As Boolean = True)
            Try
                ' IsFaded is cleared before stopping, so a later Refresh(False) on a scripted
                ' source calls Play again.
                IsFaded = False
                If NativeBridge.CurrentState = NativeBridge.PlaybackState.Scripted Then
                    If Entity IsNot Nothing Then
                        CType(Entity, Scripts2.ScriptHost).Pause2()
                    End If
                ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Clip Then
                    If Queue IsNot Nothing Then
                        AdvanceQueue(Queue)
                    End If
                ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Native Then
                    If Player IsNot Nothing Then
                        StopPlayer(Player)
                    End If
                End If
                ' The record is added to PendingSounds before it is removed from ActiveSounds.
                ' This happens even when no source is set, but it is skipped if a stop call
                ' throws.
                If release Then
                    NativeBridge.PendingSounds.Add(Me)
                    NativeBridge.ActiveSounds.Remove(Me)
                End If
            Catch eh As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Checks whether playback has ended.
        ''' </summary>
        Public Function IsFinished() As Boolean
            Try
                If NativeBridge.CurrentState = NativeBridge.PlaybackState.Scripted Then
                    If Entity IsNot Nothing Then
                        ' A False result from TrySetSourceValue counts as finished. Otherwise
                        ' ApplyState may restart a paused source, and IsPaused decides the result.
                        Dim stopped As Boolean = Not TrySetSourceValue(Entity, Duration)
                        If Not stopped Then
                            ApplyState()
                            stopped = IsPaused
                        End If
                        Return stopped
                    End If
                ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Clip Then
                    If Queue IsNot Nothing Then
                        ' Clips report finished only through IsQueueReady and never call
                        ' ApplyState.
                        Return IsQueueReady(Queue)
                    End If
                ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Native Then
                    If Player IsNot Nothing Then
                        ' The position is saved in _lastPosition on every check, before the end
                        ' test runs.
                        _lastPosition = GetPlayerPosition(Player)
                        Dim ended As Boolean = HasPlayerEnded(Player)
                        If Not ended Then
                            ApplyState()
                            ended = IsPaused
                        End If
                        ' A player that fails PlayerHasLength counts as finished even if it has
                        ' not ended.
                        Return ended OrElse Not PlayerHasLength(Player)
                    End If
                End If
            Catch eh As Exception
            End Try
            ' Reached when the state is unrecognised, the active engine's source is Nothing, or a
            ' call threw, so all of these cases read as not finished.
            Return False
        End Function

        ''' <summary>
        ''' Releases the source of the active engine.
        ''' </summary>
        Public Sub Clear2()
            ' Each branch stops, releases and then clears its field, so IsBusy returns False
            ' afterwards and the other methods skip the source. Only the scripted branch catches
            ' exceptions, so a failure in the clip or player calls reaches the caller and leaves
            ' that field set.
            If NativeBridge.CurrentState = NativeBridge.PlaybackState.Scripted Then
                Try
                    If Entity IsNot Nothing Then
                        CType(Entity, Scripts2.ScriptHost).Pause2()
                        ResetSourceState(Entity)
                        Entity = Nothing
                    End If
                Catch eh As Exception
                End Try
            ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Clip Then
                If Queue IsNot Nothing Then
                    AdvanceQueue(Queue)
                    ClearQueue(Queue)
                    Queue = Nothing
                End If
            ElseIf NativeBridge.CurrentState = NativeBridge.PlaybackState.Native Then
                If Player IsNot Nothing Then
                    StopPlayer(Player)
                    ClosePlayer(Player)
                    Player = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Updates the position of the sound from its source.
        ''' </summary>
        Public Sub UpdatePosition()
            ' When Tag fails IsQueueValid, Position keeps its last value, but ComputeAngleFactor
            ' still runs on it.
            If IsQueueValid(Tag) Then
                Position = GetEntityPosition(Tag)
            End If
            ComputeAngleFactor(Position)
        End Sub

        ''' <summary>
        ''' Gets the distance multiplier.
        ''' </summary>
        Public Function ComputeAttenuation() As Double
            ' With IsEnabled set, the sound is not attenuated at all.
            If IsEnabled Then
                Return 1.0
            Else
                ' The factor is 1 minus the distance from GetCurrentPosition to Position divided
                ' by Range, so Range 50 and a distance of 20 give 0.6. The result is then bounded
                ' by MinValue against 1.0 and by Math.Max against 0, so a sound beyond Range
                ' cannot get a negative factor.
                Dim origin As GTA.Math.Vector3 = GetCurrentPosition()
                Return Math.Max(0, MinValue(1.0, 1.0 - origin.DistanceTo(Position) / Range))
            End If
        End Function

    End Class

End Class
End Namespace
