' Runs timed effects that are advanced by repeated calls: TimedPush pushes an entity along a
' velocity or toward a target, ActionStep applies a two-entity effect for a limited time, and
' VisibilityHold forces an entity visible for a limited time. Each constructor acts at once and
' adds the object to a shared NativeBridge list only when IsEntityValid accepts its entity (both
' entities for ActionStep). UpdateMovement and the Monitor methods then compare the current time
' with the stored start time and end the effect by throwing an exception that carries a localized
' message. ReportItem adds readiness and stop checks that use Category or Mode depending on
' whether its ReportDocument is enabled, plus thin shared wrappers over strings, INI writes, enums
' and enumerators.
Namespace Audio
    Partial Public Class NativeBridge

        Partial Public Class ReportDocument
            Partial Public Class ReportItem

                Public Sub New(name As String, control As ControlId, kind As EntityKind, settings As Global.App.Ini.IniFile, defaultKey As String, key As String, isToggle As Boolean, isActive As Boolean)
                    ' The fields are the defaults that Update passes to each INI read; the
                    ' display text starts as the placeholder that ReadValue replaces.
                    Section = name
                    Category = control
                    Mode = kind
                    _store = settings
                    BasePath = defaultKey
                    _key = key
                    Changed = isToggle
                    Exists = isActive
                    _displayText = LookupText(3958)
                    ' Called last so that every field is already set when Update reads it.
                    Update()
                End Sub

                ''' <summary>
                ''' When the document is disabled, the result comes from ShowOverlay on Category
                ''' with the flag false. When it is enabled, Mode is cast to ControlId and used
                ''' instead. A disabled document whose overlay check fails falls through to False.
                ''' Context must be a ReportDocument or the cast throws. The Boolean result is
                ''' returned boxed as Object.
                ''' </summary>
                Public Function CheckPrimaryReady() As Object
                    If Not DirectCast(Context, ReportDocument).Enabled Then
                        If NativeBridge.ShowOverlay(Category, False) Then
                            Return True
                        End If
                    End If
                    If DirectCast(Context, ReportDocument).Enabled Then
                        Return NativeBridge.ShowOverlay(CType(Mode, ControlId), False)
                    End If
                    Return False
                End Function

                ''' <summary>
                ''' Same selection as CheckPrimaryReady, but ShowOverlay gets the flag true.
                ''' </summary>
                Public Function CheckSecondaryReady() As Object
                    If Not DirectCast(Context, ReportDocument).Enabled Then
                        If NativeBridge.ShowOverlay(Category, True) Then
                            Return True
                        End If
                    End If
                    If DirectCast(Context, ReportDocument).Enabled Then
                        Return NativeBridge.ShowOverlay(CType(Mode, ControlId), True)
                    End If
                    Return False
                End Function

                ''' <summary>
                ''' Same Category/Mode selection, but it asks IsTaskDone, which reports whether the
                ''' overlay is visible.
                ''' </summary>
                Public Function CheckAnyReady() As Object
                    If Not DirectCast(Context, ReportDocument).Enabled Then
                        If IsTaskDone(Category) Then
                            Return True
                        End If
                    End If
                    If DirectCast(Context, ReportDocument).Enabled Then
                        Return IsTaskDone(CType(Mode, ControlId))
                    End If
                    Return False
                End Function

                ''' <summary>
                ''' Only one id is ever touched per call. A disabled document clears Category, and
                ''' only if Changed (the constructor's isToggle) is set. An enabled document clears
                ''' Mode, and only if Exists (isActive) is set. If neither flag holds, nothing is
                ''' called.
                ''' </summary>
                Public Sub StopTasks()
                    If Not DirectCast(Context, ReportDocument).Enabled Then
                        If Changed Then
                            NativeBridge.SetOverlayKind(Category, False)
                        End If
                    Else
                        If Exists Then
                            NativeBridge.SetOverlayKind(CType(Mode, ControlId), False)
                        End If
                    End If
                End Sub

                Friend Shared Function LookupText(id As Integer) As Object
                    Return Global.Localization.StringTable.GetString(id)
                End Function

                Friend Shared Function CanProceed() As Boolean
                    Return NativeBridge.IsInputEnabled()
                End Function

                Friend Shared Function HasNoActiveRunner() As Boolean
                    Return ActiveRunner Is Nothing
                End Function

                Friend Shared Function GetActiveRunner() As ReportItem
                    Return DirectCast(ActiveRunner, ReportItem)
                End Function

                ''' <summary>
                ''' Text, oldValue and newValue must all be strings. A non-string throws
                ''' InvalidCastException from DirectCast.
                ''' </summary>
                Friend Shared Function ReplaceText(text As Object, oldValue As Object, newValue As Object) As Object
                    Return DirectCast(text, String).Replace(DirectCast(oldValue, String), DirectCast(newValue, String))
                End Function

                ''' <summary>
                ''' StrComp returns -1, 0 or 1. ignoreCase picks CompareMethod.Text, so "A" and "a"
                ''' give 0; otherwise it picks CompareMethod.Binary, which compares ordinal codes.
                ''' </summary>
                Friend Shared Function CompareText(left As Object, right As Object, ignoreCase As Boolean) As Integer
                    Return StrComp(DirectCast(left, String), DirectCast(right, String), If(ignoreCase, CompareMethod.Text, CompareMethod.Binary))
                End Function

                Friend Shared Function IsUpperChar(value As Char) As Boolean
                    Return Char.IsUpper(value)
                End Function

                Friend Shared Function CharToString(value As Char) As Object
                    Return CStr(value)
                End Function

                Friend Shared Function ConcatThree(first As Object, second As Object, third As Object) As Object
                    Return DirectCast(first, String) & DirectCast(second, String) & DirectCast(third, String)
                End Function

                Friend Shared Function ConcatTwo(first As Object, second As Object) As Object
                    Return DirectCast(first, String) & DirectCast(second, String)
                End Function

                Friend Shared Function GetLength(text As Object) As Integer
                    Return DirectCast(text, String).Length
                End Function

                ''' <summary>
                ''' Writes a Boolean under section first and key second in the given INI file. The
                ''' target must be an IniFile.
                ''' </summary>
                Friend Shared Sub ApplyStringOption(target As Object, first As Object, second As Object, flag As Boolean)
                    DirectCast(target, Global.App.Ini.IniFile).WriteBool(DirectCast(first, String), DirectCast(second, String), flag)
                End Sub

                Friend Shared Function IntToString(value As Integer) As Object
                    Return CStr(value)
                End Function

                ''' <summary>
                ''' String counterpart of ApplyStringOption: third is written as the value under
                ''' section first, key second.
                ''' </summary>
                Friend Shared Sub ApplyStringPair(target As Object, first As Object, second As Object, third As Object)
                    DirectCast(target, Global.App.Ini.IniFile).WriteString(DirectCast(first, String), DirectCast(second, String), DirectCast(third, String))
                End Sub

                Friend Shared Function GetTypeHandle(token As Integer) As RuntimeTypeHandle
                    Return Global.l.TypeResolver.gbl(token)
                End Function

                ''' <summary>
                ''' Turns a handle from GetTypeHandle into a Type that GetEnumValues can enumerate.
                ''' </summary>
                Friend Shared Function ToType(handle As RuntimeTypeHandle) As Type
                    Return Type.GetTypeFromHandle(handle)
                End Function

                ''' <summary>
                ''' Returns an Array of the enum's values in their declared order. The type must be
                ''' an enum, or [Enum].GetValues throws.
                ''' </summary>
                Friend Shared Function GetEnumValues(enumType As Type) As Object
                    Return [Enum].GetValues(enumType)
                End Function

                ''' <summary>
                ''' The IEnumerator contract leaves Current undefined until MoveNextItem has
                ''' returned True, so callers advance first and then read.
                ''' </summary>
                Friend Shared Function GetCurrent(enumerator As Object) As Object
                    Return DirectCast(enumerator, IEnumerator).Current
                End Function

                Friend Shared Function ObjectToString(value As Object) As Object
                    Return CStr(value)
                End Function

                ''' <summary>
                ''' CInt parses the string and rounds halves to even, so "2.5" gives 2 and "3.5"
                ''' gives 4. Non-numeric text throws InvalidCastException.
                ''' </summary>
                Friend Shared Function StringToInt(text As Object) As Integer
                    Return CInt(DirectCast(text, String))
                End Function

                Friend Shared Function MoveNextItem(enumerator As Object) As Boolean
                    Return DirectCast(enumerator, IEnumerator).MoveNext()
                End Function

                ''' <summary>
                ''' Ends an enumeration; the item must implement IDisposable.
                ''' </summary>
                Friend Shared Sub DisposeItem(item As Object)
                    DirectCast(item, IDisposable).Dispose()
                End Sub

                ''' <summary>
                ''' GTA.Script.Wait yields the running script for the given milliseconds before
                ''' continuing.
                ''' </summary>
                Friend Shared Sub WaitMilliseconds(milliseconds As Integer)
                    GTA.Script.Wait(milliseconds)
                End Sub

                Friend Shared Function ConcatFour(first As Object, second As Object, third As Object, fourth As Object) As Object
                    Return DirectCast(first, String) & DirectCast(second, String) & DirectCast(third, String) & DirectCast(fourth, String)
                End Function

                Friend Shared Function ResolveDefault() As Object
                    Return NativeBridge.GetScriptName()
                End Function

                Friend Shared Function IsTaskDone(id As ControlId) As Boolean
                    Return NativeBridge.IsOverlayVisible(id)
                End Function
            End Class
        End Class

        ''' <summary>
        ''' A timed two-entity effect: the constructor calls ApplyEntityEffect with the flag false,
        ''' and Detach2 makes the matching call with the flag true.
        ''' </summary>
        Public Class ActionStep
            Public BoundEntity As Object
            Public OtherEntity As Object
            Public TimeoutMs As Integer
            Public StartTime As DateTime
            Private Shared ActiveBinding As Object

            ''' <summary>
            ''' EnsureInitialized runs before any field is touched. When either entity is invalid,
            ''' nothing is registered or applied and StartTime stays at its default, so a later
            ''' MonitorTimeout sees a very large elapsed time and ends at once.
            ''' </summary>
            Public Sub New(first As GTA.Entity, second As GTA.Entity, timeout As Integer)
                EnsureInitialized()
                BoundEntity = Nothing
                OtherEntity = Nothing
                BoundEntity = first
                OtherEntity = second
                TimeoutMs = timeout
                If NativeBridge.IsEntityValid(BoundEntity) AndAlso IsEntityValid(OtherEntity) Then
                    NativeBridge._particleEffects.Add(Me)
                    NativeBridge.ApplyEntityEffect(BoundEntity, OtherEntity, False)
                    StartTime = GetCurrentTime()
                End If
            End Sub

            ''' <summary>
            ''' Meant to be called repeatedly. Once more than TimeoutMs has passed since the
            ''' constructor, Detach2 runs first and then the exception ends the step, so the effect
            ''' is undone before the caller sees the throw. For example, with TimeoutMs 500, a call
            ''' at 501 ms detaches and throws.
            ''' </summary>
            Public Sub MonitorTimeout()
                Dim currentTime As DateTime = GetCurrentTime()
                Dim elapsed As TimeSpan = currentTime.Subtract(StartTime)
                If elapsed.TotalMilliseconds > TimeoutMs Then
                    Detach2()
                    Throw New Exception(DirectCast(LookupText(24492), String))
                End If
            End Sub

            Public Sub Detach2()
                NativeBridge.ApplyEntityEffect(BoundEntity, OtherEntity, True)
            End Sub

            Friend Shared Sub EnsureInitialized()
                Global.k.Bootstrap.gbi()
            End Sub

            Friend Shared Function IsEntityValid(entity As Object) As Boolean
                Return NativeBridge.IsEntityValid(entity)
            End Function

            Friend Shared Function GetCurrentTime() As DateTime
                Return Now
            End Function

            Friend Shared Function HasNoActiveBinding() As Boolean
                Return ActiveBinding Is Nothing
            End Function

            Friend Shared Function GetActiveBinding() As ActionStep
                Return DirectCast(ActiveBinding, ActionStep)
            End Function

            Friend Shared Function LookupText(id As Integer) As Object
                Return Global.Localization.StringTable.GetString(id)
            End Function
        End Class

        ''' <summary>
        ''' Keeps an entity visible until a timeout; each MonitorVisibility call re-forces
        ''' visibility.
        ''' </summary>
        Public Class VisibilityHold
            Public Entity As Object
            Public TimeoutMs As Integer
            Public StartTime As DateTime
            Friend Shared ActiveVisibility As Object

            ''' <summary>
            ''' StartTime is recorded even for an invalid entity, but only a valid one is added to
            ''' _audioCues.
            ''' </summary>
            Public Sub New(target As GTA.Entity, timeout As Integer)
                EnsureInitialized()
                Entity = target
                TimeoutMs = timeout
                StartTime = GetCurrentTime()
                If IsEntityValid(Entity) Then
                    NativeBridge._audioCues.Add(Me)
                End If
            End Sub

            ''' <summary>
            ''' Any frame where the entity has turned invisible is corrected before the timeout
            ''' test. When TimeoutMs is exceeded, ShowEntity leaves the entity visible and the
            ''' exception ends the hold.
            ''' </summary>
            Public Sub MonitorVisibility()
                Dim currentTime As DateTime
                Dim elapsed As TimeSpan
                If Not IsEntityVisible(Entity) Then
                    SetEntityVisible(Entity, True)
                End If
                currentTime = Now
                elapsed = currentTime.Subtract(StartTime)
                If elapsed.TotalMilliseconds > TimeoutMs Then
                    ShowEntity()
                    Throw New Exception(DirectCast(LookupText(24492), String))
                End If
            End Sub

            ''' <summary>
            ''' Writes IsVisible only when it is currently false, so a visible entity is left
            ''' untouched.
            ''' </summary>
            Public Sub ShowEntity()
                If Not IsEntityVisible(Entity) Then
                    DirectCast(Entity, GTA.Entity).IsVisible = True
                End If
            End Sub

            Friend Shared Sub EnsureInitialized()
                Global.k.Bootstrap.gbi()
            End Sub

            Friend Shared Function IsEntityValid(entity As Object) As Boolean
                Return NativeBridge.IsEntityValid(entity)
            End Function

            Friend Shared Function GetCurrentTime() As DateTime
                Return Now
            End Function

            Friend Shared Function HasNoActiveVisibility() As Boolean
                Return ActiveVisibility Is Nothing
            End Function

            Friend Shared Function GetActiveVisibility() As VisibilityHold
                Return DirectCast(ActiveVisibility, VisibilityHold)
            End Function

            ''' <summary>
            ''' Entity must be a GTA.Entity; the cast throws otherwise.
            ''' </summary>
            Friend Shared Function IsEntityVisible(entity As Object) As Boolean
                Return DirectCast(entity, GTA.Entity).IsVisible
            End Function

            Friend Shared Sub SetEntityVisible(entity As Object, visible As Boolean)
                DirectCast(entity, GTA.Entity).IsVisible = visible
            End Sub

            Friend Shared Function LookupText(id As Integer) As Object
                Return Global.Localization.StringTable.GetString(id)
            End Function
        End Class

        Partial Public Class TimedPush
            Public Entity As Object
            Public CurrentVelocity As GTA.Math.Vector3
            Public BaseVelocity As GTA.Math.Vector3
            Public DurationMs As Integer
            Private _startTime As DateTime
            Public Target As Object
            Public IsFollowing As Boolean
            ''' <summary>
            ''' Follow mode drops Target once the distance falls below this value (1 by default) or
            ''' the two entities touch.
            ''' </summary>
            Public MinDistance As Double
            ''' <summary>
            ''' SKEL_ROOT together with an empty _boneName selects the velocity and follow logic in
            ''' UpdateMovement; any other bone or a bone name selects the bone-force logic instead.
            ''' </summary>
            Private _bone As GTA.Bone
            Private _boneName As Object
            Public IsInitialized As Boolean
            Friend Shared ActiveFollower As Object

            ''' <summary>
            ''' IsInitialized and the bone settings are set before the validity check, so an invalid
            ''' subject leaves them set but skips the force, the start time and the _blipRecords
            ''' registration. A valid subject gets one ApplyForce immediately, and BaseVelocity
            ''' keeps the initial velocity that later decay scales.
            ''' </summary>
            Public Sub New(subject As GTA.Entity, velocity As GTA.Math.Vector3, duration As Integer, Optional bone As GTA.Bone = GTA.Bone.SKEL_ROOT, Optional boneName As String = "")
                Global.k.Bootstrap.gbi()
                Entity = Nothing
                Target = Nothing
                IsFollowing = False
                MinDistance = 1D
                _bone = bone
                _boneName = boneName
                IsInitialized = True
                Entity = subject
                If Not IsEntityValid(Entity) Then
                    Return
                End If
                CurrentVelocity = velocity
                DurationMs = duration
                ApplyEntityForce(Entity, velocity)
                BaseVelocity = CurrentVelocity
                _startTime = GetCurrentTime()
                NativeBridge._blipRecords.Add(Me)
            End Sub

            ''' <summary>
            ''' Called each tick. Throws first if the entity is no longer valid, then runs at most
            ''' one movement branch, then the ped configuration, then the bone force.
            ''' </summary>
            Public Sub UpdateMovement()
                Dim currentTime As DateTime
                Dim elapsed As TimeSpan
                Dim position As GTA.Math.Vector3
                Dim direction As GTA.Math.Vector3
                Dim elapsedMs As Double

                If Not IsEntityValid(Entity) Then
                    Throw New Exception(DirectCast(LookupText(30394), String))
                End If

                If _bone = GTA.Bone.SKEL_ROOT AndAlso CompareText(_boneName, "", False) = 0 Then
                    If IsFollowing AndAlso IsEntityValid(Target) Then
                        ' Unit vector from the entity to the target. Force is applied along it,
                        ' and the velocity is set to it times the current speed, so the direction
                        ' changes while the speed stays the same.
                        direction = GTA.Math.Vector3.Normalize(SubtractVectors(GetPosition(Target), GetPosition(Entity)))
                        ApplyEntityForce(Entity, direction)
                        SetVelocity(Entity, ScaleVector(direction, CurrentVelocity.Length()))
                        ' Resetting the start time on every follow tick keeps the duration timeout
                        ' from firing while following.
                        _startTime = GetCurrentTime()
                        position = GetPosition(Entity)
                        If position.DistanceTo(GetPosition(Target)) < MinDistance OrElse AreTouching(Entity, Target) OrElse DirectCast(Target, GTA.Entity).IsTouching(DirectCast(Entity, GTA.Entity)) Then
                            ' After Target is cleared, IsEntityValid is asked about Nothing on
                            ' later calls, and IsFollowing still pins CurrentVelocity to
                            ' BaseVelocity in the timed branch.
                            Target = Nothing
                        End If
                    Else
                        currentTime = GetCurrentTime()
                        elapsed = currentTime.Subtract(_startTime)
                        elapsedMs = elapsed.TotalMilliseconds
                        position = GetVelocity(Entity)
                        ' Velocity is reasserted when the entity is slower than the target speed,
                        ' and always during the first 200 ms.
                        If position.Length() < CurrentVelocity.Length() OrElse elapsedMs < 200 Then
                            ' Raises the speed cap to at least 200: a speed of 15 gives 200, and
                            ' 250 gives 250. The cap therefore never limits the push.
                            CallNative(GTA.Native.Hash.SET_ENTITY_MAX_SPEED, New GTA.Native.InputArgument() {DirectCast(Entity, GTA.Entity), DirectCast(ToInputArgument(MaxFloat(200.0F, CurrentVelocity.Length())), GTA.Native.InputArgument)})
                            ApplyEntityForce(Entity, CurrentVelocity)
                            DirectCast(Entity, GTA.Entity).Velocity = CurrentVelocity
                        End If
                        If IsFollowing Then
                            CurrentVelocity = BaseVelocity
                        Else
                            ' Linear decay from 1.05 of BaseVelocity. With DurationMs 1000, the
                            ' factor is 1.05 at 0 ms, 0.55 at 500 ms and 0.05 at 1000 ms.
                            CurrentVelocity = ScaleVector(BaseVelocity, CSng(1.05 - Math.Max(0D, elapsedMs / DurationMs)))
                        End If
                        ' Ending by exception means the caller of this tick must handle it. With
                        ' DurationMs of zero, any positive elapsed time ends the push.
                        If elapsedMs > DurationMs Then
                            Throw New Exception(DirectCast(LookupText(24492), String))
                        End If
                    End If
                End If

                ' The DirectCast to GTA.Ped requires that CheckObject accepts only entities that
                ' are Peds.
                If IsInitialized AndAlso CheckObject(Entity) Then
                    NativeBridge.ConfigureEntity(DirectCast(Entity, GTA.Ped), 1000, 1000, CType(-666, NativeBridge.ActionMode), True, True, False)
                End If

                ' The bone branches skip both the timeout and the decay, so their force stays at
                ' 1.5 times CurrentVelocity (for example, 0,10,0 becomes 0,15,0) for as long as
                ' ticks continue.
                If _bone <> GTA.Bone.SKEL_ROOT Then
                    ' Peds resolve the GTA.Bone value. Other entities resolve the bone by its
                    ' name, _boneName.
                    If CheckObject(Entity) Then
                        NativeBridge.CreateProp(Entity, CurrentVelocity * 1.5F, GetZeroVector(), DirectCast(Entity, GTA.Ped).GetBoneIndex(_bone), 1, False, False, False, False, False)
                    Else
                        NativeBridge.CreateProp(Entity, ScaleVector(CurrentVelocity, 1.5F), GetZeroVector(), DirectCast(Entity, GTA.Entity).GetBoneIndex(DirectCast(_boneName, String)), 1, False, False, False, False, False)
                    End If
                ElseIf DirectCast(_boneName, String) <> "" Then
                    ' SKEL_ROOT with a non-empty name resolves the index through GetBoneIndex4 by
                    ' name.
                    NativeBridge.CreateProp(Entity, ScaleVector(CurrentVelocity, 1.5F), GetZeroVector(), GetBoneIndex4(Entity, _boneName), 1, False, False, False, False, False)
                End If
            End Sub

            Friend Shared Function IsEntityValid(entity As Object) As Boolean
                Return NativeBridge.IsEntityValid(entity)
            End Function

            Friend Shared Sub ApplyEntityForce(entity As Object, force As GTA.Math.Vector3)
                DirectCast(entity, GTA.Entity).ApplyForce(force)
            End Sub

            Friend Shared Function GetCurrentTime() As DateTime
                Return Now
            End Function

            Friend Shared Function HasNoActiveFollower() As Boolean
                Return ActiveFollower Is Nothing
            End Function

            Friend Shared Function GetActiveFollower() As TimedPush
                Return DirectCast(ActiveFollower, TimedPush)
            End Function

            Friend Shared Function CompareText(left As Object, right As Object, ignoreCase As Boolean) As Integer
                Return StrComp(DirectCast(left, String), DirectCast(right, String), If(ignoreCase, CompareMethod.Text, CompareMethod.Binary))
            End Function

            Friend Shared Function GetVelocity(entity As Object) As GTA.Math.Vector3
                Return DirectCast(entity, GTA.Entity).Velocity
            End Function

            ''' <summary>
            ''' Returns the larger of the two values; UpdateMovement uses it to set a floor of 200
            ''' on the speed cap.
            ''' </summary>
            Friend Shared Function MaxFloat(first As Single, second As Single) As Single
                Return Math.Max(first, second)
            End Function

            Friend Shared Function ToInputArgument(value As Single) As Object
                Return CType(value, GTA.Native.InputArgument)
            End Function

            ''' <summary>
            ''' Arguments must be an InputArgument array; the native hash receives the arguments in
            ''' order.
            ''' </summary>
            Friend Shared Sub CallNative(hash As GTA.Native.Hash, arguments As Object)
                GTA.Native.Function.Call(hash, DirectCast(arguments, GTA.Native.InputArgument()))
            End Sub

            ''' <summary>
            ''' Component-wise multiply; a negative factor would reverse the direction.
            ''' </summary>
            Friend Shared Function ScaleVector(vector As GTA.Math.Vector3, factor As Single) As GTA.Math.Vector3
                Return vector * factor
            End Function

            Friend Shared Function LookupText(id As Integer) As Object
                Return Global.Localization.StringTable.GetString(id)
            End Function

            Friend Shared Function GetPosition(entity As Object) As GTA.Math.Vector3
                Return DirectCast(entity, GTA.Entity).Position
            End Function

            Friend Shared Function SubtractVectors(first As GTA.Math.Vector3, second As GTA.Math.Vector3) As GTA.Math.Vector3
                Return first - second
            End Function

            Friend Shared Sub SetVelocity(entity As Object, velocity As GTA.Math.Vector3)
                DirectCast(entity, GTA.Entity).Velocity = velocity
            End Sub

            ''' <summary>
            ''' Touching is tested from the first entity's side; UpdateMovement also checks the
            ''' reverse direction.
            ''' </summary>
            Friend Shared Function AreTouching(first As Object, second As Object) As Boolean
                Return DirectCast(first, GTA.Entity).IsTouching(DirectCast(second, GTA.Entity))
            End Function
        End Class
    End Class
End Namespace
