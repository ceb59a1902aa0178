' Plays and tracks ped animations through game native calls, using shared lists of per-ped command
' records, recovery settings, sound timers and requested dictionary names. The play methods
' request the dictionary through SetNameBlocked, clear the keep-task setting, scale the speed by
' SpeedScale, issue TASK_PLAY_ANIM and stamp _lastTick. ApplyPedModifier also registers a
' PedCommand for flags of 16 or more, which UpdateRecord later executes and removes. It only plays
' once enough time has passed since the entity's last animation: more than 100 ms at 30 fps or
' above, more than 200 ms below that. The query helpers check the ragdoll state and
' IS_ENTITY_PLAYING_ANIM before they read the animation's current time.
Namespace Audio
Partial Public Class NativeBridge
    ''' <summary>
    ''' Returns the first record in _pedRecords whose target matches o and that passes every filter,
    ''' or Nothing. An empty name or label skips that check, and the AudioIdName mode skips the
    ''' option check, so FindRecord(o) matches any record for o.
    ''' </summary>
    Private Shared Function FindRecord(o As Object, Optional name As String = "", Optional label As String = "", Optional mode As CollisionMode = CollisionMode.AudioIdName) As PedCommand
        For Each record As PedCommand In _pedRecords
            If Not ObjectsEqual(record.Target, o) Then
                Continue For
            End If

            If name <> "" AndAlso name <> record.Name Then
                Continue For
            End If

            If label <> "" AndAlso label <> CStr(record.Label) Then
                Continue For
            End If

            If mode <> CollisionMode.AudioIdName AndAlso mode <> record.[Option] Then
                Continue For
            End If

            Return record
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Finds any record for o, executes it with factor and removes it, repeating until FindRecord
    ''' returns Nothing. Each removal happens after FindRecord's loop has returned, so the list is
    ''' never changed while it is being enumerated.
    ''' </summary>
    Public Shared Sub UpdateRecord(o As Object, Optional factor As Double = 2)
        Do
            Dim record As PedCommand = FindRecord(o, "")
            If record Is Nothing Then Return
            record.Execute(factor)
            _pedRecords.Remove(record)
        Loop
    End Sub
    ''' <summary>
    ''' Returns at once for a ragdolling ped. Otherwise a flag of 16 or more registers a PedCommand,
    ''' reusing one that already matches dict, anim and flag, even if the load check below then
    ''' stops playback.
    ''' </summary>
    Public Shared Sub ApplyPedModifier(o As Object, dict As Object, anim As Object, Optional speed As Double = 8, Optional flag As CollisionMode = CollisionMode.AudioIdName, Optional lockY As Boolean = False, Optional threshold As Double = 1, Optional rate As Double = 0, Optional restart As Boolean = True)
        Dim record As PedCommand
        If IsPedRagdoll(o) Then Exit Sub
        If CInt(flag) >= 16 Then
            record = FindRecord(o, CStr(dict), CStr(anim), flag)
            If record Is Nothing Then
                record = New PedCommand(CType(o, GTA.Ped), CStr(dict), CStr(anim), flag)
                _pedRecords.Add(record)
            End If
        End If
        ' Plays only when IsHandleLoadHigh is true. For example, with threshold 1 at 60 fps and 80
        ' ms since the last animation, the method exits here.
        If Not IsHandleLoadHigh(GetEntityHandle(o), threshold) Then Exit Sub
        If restart AndAlso IsPedGettingUp(o) Then
            ClearAllTasksImmediately(GetPedTask(o))
        End If
        SetNameBlocked(dict, False)
        SetPedAlwaysKeepTask(o, False)
        ' The blend-in uses the scaled speed and the blend-out uses its negation. With the default
        ' 8 and a SpeedScale of 1.5, that is 12 in and -12 out, with a duration of -1.
        speed *= SpeedScale
        GTA.Native.[Function].Call(GTA.Native.Hash.TASK_PLAY_ANIM, ToPedArg(o), StringToInputArgument(dict), StringToInputArgument(anim), DoubleToInputArgument(speed), DoubleToInputArgument(speed * -1), ToIntArg(-1), ToIntArg(CInt(flag)), rate, ToBoolArg(False), ToBoolArg(lockY), ToBoolArg(False))
        _lastTick = DateTime.Now
        Dim sound As New SoundRecord(CType(o, GTA.Entity).Handle)
        ' When EffectScale is anything but exactly 1, the animation's speed is then set to 1.
        If EffectScale = 1 Then
            Return
        End If
        SetEntityAnimSpeed(o, dict, anim, 1)
    End Sub
    ''' <summary>
    ''' Follows ApplyPedModifier's play path without the ragdoll, record, load and getting-up steps,
    ''' and passes a playback rate of 0.
    ''' </summary>
    Public Shared Sub ApplyEffectToPed(o As Object, dict As Object, anim As Object, Optional speed As Double = 8, Optional flag As CollisionMode = CollisionMode.AudioIdName, Optional lockY As Boolean = False)
        SetNameBlocked(dict, False)
        SetPedAlwaysKeepTask(o, False)
        speed *= SpeedScale
        CallNative(GTA.Native.Hash.TASK_PLAY_ANIM, New GTA.Native.InputArgument() {CType(o, GTA.Ped), StringToInputArgument(dict), StringToInputArgument(anim), DoubleToInputArgument(speed), DoubleToInputArgument(speed * -1), ToIntArg(-1), ToIntArg(CInt(flag)), ToIntArg(0), False, lockY, ToBoolArg(False)})
        _lastTick = DateTime.Now
        Dim sound As New SoundRecord(GetEntityHandle(o))
    End Sub
    ''' <summary>
    ''' Uses threshold 1, rate 0 and restart, so all of ApplyPedModifier's checks apply to the
    ''' player's character.
    ''' </summary>
    Public Shared Sub ApplyToPlayer(dict As Object, anim As Object, Optional speed As Double = 8, Optional flag As CollisionMode = CollisionMode.AudioIdName, Optional lockY As Boolean = False)
        ApplyPedModifier(GetPlayerCharacter(GetPlayer()), dict, anim, speed, flag, lockY, 1, 0, True)
    End Sub
    ''' <summary>
    ''' Measures from the last call to ApplyPedModifier or ApplyEffectToPed that reached
    ''' TASK_PLAY_ANIM.
    ''' </summary>
    Public Shared Function GetElapsedMilliseconds() As Double
        Dim o As Date = DateTime.Now
        Dim span As TimeSpan = o.Subtract(_lastTick)
        Return span.TotalMilliseconds
    End Function
    ''' <summary>
    ''' Uses the first SoundRecord whose Id equals o. An exception for an entry is swallowed and the
    ''' loop moves on. With no match it returns 100000, so callers see a long elapsed time.
    ''' </summary>
    Public Shared Function GetTimerElapsed(o As Integer) As Double
        For Each sound As SoundRecord In _soundRecords
            Try
                If sound.Id <> o Then Continue For
                Dim now As DateTime = DateTime.Now
                Dim time As TimeSpan = now.Subtract(sound.Timestamp)
                Return time.TotalMilliseconds
            Catch ex As Exception
            End Try
        Next
        Return 100000
    End Function
    Public Shared Function IsFrameTimeHigh() As Boolean
        If GetGameFps() >= 30 Then
            Return GetElapsedSinceLastAnim() > 100
        End If
        Return GetElapsedSinceLastAnim() > 200
    End Function
    ''' <summary>
    ''' The If yields 1 or 0, and the negation makes that -1 or 0, so the result is true exactly
    ''' when the elapsed time exceeds the limit. The scale only applies at 30 fps or above; for
    ''' example, scale 2 at 45 fps needs more than 200 ms.
    ''' </summary>
    Public Shared Function IsEntityLoadHigh(o As Object, Optional scale As Double = 1) As Boolean
        Dim loadValue As Double = 0
        If GTA.Game.FPS >= 30 Then
            loadValue = -If(GetElapsedSinceEntityAnim(CType(o, GTA.Entity).Handle) > 100 * scale, 1, 0)
        Else
            loadValue = -If(GetElapsedSinceEntityAnim(GetEntityHandle(o)) > 200, 1, 0)
        End If
        Return loadValue <> 0
    End Function
    ''' <summary>
    ''' Performs the same test as IsEntityLoadHigh, keyed by handle; the branches are ordered the
    ''' other way round but give the same results.
    ''' </summary>
    Public Shared Function IsHandleLoadHigh(o As Integer, Optional scale As Double = 1) As Boolean
        Dim loadValue As Double = 0
        If GTA.Game.FPS < 30 Then
            loadValue = -If(GetElapsedSinceEntityAnim(o) > 200, 1, 0)
        Else
            loadValue = -If(GetElapsedSinceEntityAnim(o) > 100 * scale, 1, 0)
        End If
        Return loadValue <> 0
    End Function
    ''' <summary>
    ''' The first time a name is seen, it is added to _blockedNames and requested. For a name
    ''' already listed, the method returns early when release is set and IsClipSetLoaded is true, or
    ''' when release is not set and IsEntityDead(o) is true. Otherwise the name is requested again,
    ''' with release choosing the RequestAnimationDict flags.
    ''' </summary>
    Public Shared Sub SetNameBlocked(o As Object, Optional release As Boolean = False)
        Dim blocked As Boolean = _blockedNames.Contains(CStr(o))
        If blocked Then
            If release Then
                If IsClipSetLoaded(o) Then Return
            ElseIf IsEntityDead(o) Then
                Return
            End If
        End If
        If Not blocked Then
            _blockedNames.Add(CStr(o))
        End If
        If release Then
            RequestAnimationDict(o, False, True)
        Else
            RequestAnimationDict(o, True, False)
        End If
    End Sub
    ''' <summary>
    ''' Matches the target, then compares Name with dict and Text with anim as strings, and returns
    ''' the first match or Nothing.
    ''' </summary>
    Public Shared Function FindSetting(o As Object, dict As Object, anim As Object) As PedRecoveryTask
        For Each setting As PedRecoveryTask In _settings
            If Not ObjectsEqual(setting.Target, o) Then Continue For
            If CStr(setting.Name) <> CStr(dict) Then Continue For
            If CStr(setting.Text) <> CStr(anim) Then Continue For
            Return setting
        Next
        Return Nothing
    End Function
    Private Shared Sub PruneSettings()
        ' Walks the list backward so that RemoveAt does not shift entries still to be visited. Any
        ' setting whose ApplyRecoveryTask throws is dropped.
        For index As Integer = _settings.Count - 1 To 0 Step -1
            Try
                ApplyRecoveryTask(_settings(index))
            Catch ex As Exception
                _settings.RemoveAt(index)
            End Try
        Next
    End Sub
    Public Shared Sub AddSetting(o As Object, dict As Object, anim As Object, Optional speed As Double = 1, Optional startTime As Double = 0, Optional flag As Boolean = False)
        ' No task is made when FindRecoveryTask already returns a value or the ped is ragdolling.
        If FindRecoveryTask(o, dict, anim) IsNot Nothing Then Return
        If IsPedRagdoll(o) Then Return
        Dim task As New PedRecoveryTask(CType(o, GTA.Ped), CStr(dict), CStr(anim), speed, startTime, flag)
    End Sub
    ''' <summary>
    ''' True only for a ped that is not ragdolling, is playing the animation (flag 3), and has -1
    ''' &lt; time &lt; limit. With limit 1, a time of 0.4 gives true and a time of 1.0 gives false.
    ''' </summary>
    Public Shared Function IsPedModelAttached(o As Object, dict As Object, anim As Object, Optional limit As Double = 1) As Boolean
        Dim animTime As Double = -1
        SetNameBlocked(dict, False)
        If GTA.Native.[Function].Call(Of Boolean)(GTA.Native.Hash.IS_PED_RAGDOLL, CType(o, GTA.Entity)) Then
            Return False
        End If
        If Not GTA.Native.[Function].Call(Of Boolean)(GTA.Native.Hash.IS_ENTITY_PLAYING_ANIM, ToEntityArg(o), StringToInputArgument(dict), StringToInputArgument(anim), ToIntArg(3)) Then
            Return False
        End If
        animTime = GetEntityAnimTime(o, dict, anim)
        Return Not (animTime >= limit) AndAlso animTime > -1
    End Function
    ''' <summary>
    ''' The counterpart of IsPedModelAttached: true when the time is past limit. With the default 0,
    ''' that means any progress beyond the start.
    ''' </summary>
    Public Shared Function ShouldKeepPed(o As Object, dict As Object, anim As Object, Optional limit As Double = 0) As Boolean
        Dim animTime As Double = -1
        SetNameBlocked(dict, False)
        If GTA.Native.[Function].Call(Of Boolean)(GTA.Native.Hash.IS_PED_RAGDOLL, ToEntityArg(o)) Then
            Return False
        End If
        If Not GTA.Native.[Function].Call(Of Boolean)(GTA.Native.Hash.IS_ENTITY_PLAYING_ANIM, CType(o, GTA.Entity), StringToInputArgument(dict), StringToInputArgument(anim), ToIntArg(3)) Then
            Return False
        End If
        animTime = GetEntityAnimTime(o, dict, anim)
        Return animTime > limit AndAlso animTime > -1
    End Function
    Public Shared Function IsPlayerPedModel(dict As Object, anim As Object, Optional limit As Double = 1) As Boolean
        Return IsPedModelAttached(CType(GetPlayer(), GTA.Player).Character, dict, anim, limit)
    End Function
    ''' <summary>
    ''' Requests the dictionary, then reads the current time straight from the native.
    ''' </summary>
    Public Shared Function GetPedStatValue(o As Object, dict As Object, anim As Object) As Double
        SetNameBlocked(dict, False)
        Return GTA.Native.[Function].Call(Of Double)(GTA.Native.Hash.GET_ENTITY_ANIM_CURRENT_TIME, ToEntityArg(o), CStr(dict), StringToInputArgument(anim))
    End Function
    Public Shared Function GetPlayerStatValue(dict As Object, anim As Object) As Double
        Return GetEntityAnimTime(CType(GetPlayer(), GTA.Player).Character, dict, anim)
    End Function
    ''' <summary>
    ''' Writes the time without requesting the dictionary first, unlike the getters above.
    ''' </summary>
    Public Shared Sub SetPedStat(o As Object, dict As Object, anim As Object, time As Double)
        CallNative(GTA.Native.Hash.SET_ENTITY_ANIM_CURRENT_TIME, New GTA.Native.InputArgument() {ToEntityArg(o), StringToInputArgument(dict), StringToInputArgument(anim), DoubleToInputArgument(time)})
    End Sub
    Public Shared Sub SetPlayerStat(dict As Object, anim As Object, time As Double)
        SetEntityAnimTime(GetPlayerCharacter(GetPlayer()), dict, anim, time)
    End Sub
End Class
End Namespace
