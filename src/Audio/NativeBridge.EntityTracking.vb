' Shared helpers that turn entity kind codes into localized names, keep three shared lists of
' timed entity entries, convert between rotations, directions and headings, and query or load game
' models through native calls. Each tracking list follows the same pattern: a Track method either
' refreshes the timeout and start time of an existing entry or builds a new one, and a TryRemove
' method scans from the end and drops the first entry that matches. Before an entry is removed
' from the pair list or the record list, its cleanup call runs inside a Try block. The model
' helpers call the GTA natives directly through Function.Call and give back plain Boolean or
' Integer results.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
    Partial Public Class NativeBridge

        ''' <summary>
        ''' The kind codes are checked in the order written, and the first match supplies the
        ''' string. It comes either from StringTable.GetString or from GetText cast to String. Any
        ''' code not listed, including negative ones, falls back to string entry 3958.
        ''' </summary>
        Public Shared Function GetNameForKind(kind As EntityKind) As String
            Dim result As String
            If kind = 21 Then
                result = Localization.StringTable.GetString(6402)
            ElseIf kind = 45 Then
                result = DirectCast(GetText(6430), String)
            ElseIf kind = 22 Then
                result = DirectCast(GetText(6458), String)
            ElseIf kind = 23 Then
                result = Localization.StringTable.GetString(6486)
            ElseIf kind = 27 Then
                result = DirectCast(GetText(5884), String)
            ElseIf kind = 19 Then
                result = Localization.StringTable.GetString(5908)
            ElseIf kind = 189 Then
                result = DirectCast(GetText(5936), String)
            ElseIf kind = 190 Then
                result = DirectCast(GetText(5964), String)
            ElseIf kind = 32 Then
                result = Localization.StringTable.GetString(5996)
            ElseIf kind = 33 Then
                result = Localization.StringTable.GetString(6034)
            ElseIf kind = 34 Then
                result = DirectCast(GetText(6076), String)
            ElseIf kind = 35 Then
                result = DirectCast(GetText(6118), String)
            ElseIf kind = 36 Then
                result = Localization.StringTable.GetString(6162)
            ElseIf kind = 3 Then
                result = DirectCast(GetText(6194), String)
            ElseIf kind = 4 Then
                result = DirectCast(GetText(6234), String)
            ElseIf kind = 5 Then
                result = DirectCast(GetText(6278), String)
            ElseIf kind = 6 Then
                result = DirectCast(GetText(6322), String)
            ElseIf kind = 26 Then
                result = DirectCast(GetText(6368), String)
            ElseIf kind = 37 Then
                result = DirectCast(GetText(6514), String)
            ElseIf kind = 44 Then
                result = DirectCast(GetText(6588), String)
            ElseIf kind = 25 Then
                result = DirectCast(GetText(6552), String)
            ElseIf kind = 24 Then
                result = DirectCast(GetText(6628), String)
            ElseIf kind = 199 Then
                result = DirectCast(GetText(6666), String)
            ElseIf kind = 0 Then
                result = DirectCast(GetText(6688), String)
            Else
                result = Localization.StringTable.GetString(3958)
            End If
            Return result
        End Function

        ''' <summary>
        ''' The scan runs from the last index down to 0, and target may match either end of a pair.
        ''' Only the last matching pair is removed, so a target that is in several pairs needs
        ''' repeated calls until this returns False.
        ''' </summary>
        Public Shared Function TryRemoveTrackedPair(target As Object) As Boolean
            Dim i As Short = CShort(_particleEffects.Count - 1)
            While i >= 0
                If ObjectsEqual(_particleEffects(i).BoundEntity, target) OrElse ObjectsEqual(_particleEffects(i).OtherEntity, target) Then
                    ' An exception thrown by the cleanup call is discarded, so the entry is still
                    ' removed.
                    Try
                        InvokeAtStep(_particleEffects(i))
                    Catch ex As Exception
                    End Try
                    RemoveAtItem(_particleEffects, i)
                    Return True
                End If
                i -= CShort(1)
            End While
            Return False
        End Function

        ''' <summary>
        ''' An existing pair has its countdown restarted: TimeoutMs is replaced and StartTime is set
        ''' to Now. Since FindPair checks both orders, TrackPair(a, b) and TrackPair(b, a) refresh
        ''' the same entry.
        ''' </summary>
        Public Shared Sub TrackPair(first As Object, second As Object, timeoutMs As Integer)
            Dim pair As ActionStep = FindPair(first, second)
            If pair Is Nothing Then
                pair = New ActionStep(CType(first, Entity), CType(second, Entity), timeoutMs)
            Else
                pair.TimeoutMs = timeoutMs
                pair.StartTime = Now
            End If
        End Sub

        ''' <summary>
        ''' A pair matches when it holds (first, second) or (second, first). The first match in list
        ''' order is returned, or Nothing when there is no match.
        ''' </summary>
        Private Shared Function FindPair(first As Object, second As Object) As ActionStep
            Dim result As ActionStep
            For Each pair As ActionStep In _particleEffects
                If IsSameEntity(pair.BoundEntity, first) AndAlso ObjectsEqual(pair.OtherEntity, second) Then
                    result = pair
                    Return result
                End If
                If ObjectsEqual(pair.BoundEntity, second) AndAlso ObjectsEqual(pair.OtherEntity, first) Then
                    result = pair
                    Return result
                End If
            Next
            result = Nothing
            Return result
        End Function

        ''' <summary>
        ''' This works like TryRemoveTrackedPair, but on _audioCues. ShowEntity runs before removal,
        ''' and any exception it throws is swallowed, so a failed restore never blocks the removal.
        ''' </summary>
        Public Shared Function TryRemoveRecord(target As Object) As Boolean
            Dim i As Short = CShort(CountVisibilityHolds(_audioCues) - 1)
            While i >= 0
                If ObjectsEqual(_audioCues(i).Entity, target) Then
                    Try
                        _audioCues(i).ShowEntity()
                    Catch ex As Exception
                    End Try
                    RemoveVisibilityHoldAt(_audioCues, i)
                    Return True
                End If
                i -= CShort(1)
            End While
            Return False
        End Function

        ''' <summary>
        ''' The existing hold is found through FindVisibilityHold. Refreshing it resets the
        ''' countdown through GetNow instead of Now.
        ''' </summary>
        Public Shared Sub TrackRecord(target As Object, timeoutMs As Integer)
            Dim record As VisibilityHold = CType(FindVisibilityHold(target), VisibilityHold)
            If record Is Nothing Then
                record = New VisibilityHold(CType(target, Entity), timeoutMs)
            Else
                record.TimeoutMs = timeoutMs
                record.StartTime = GetNow()
            End If
        End Sub

        ''' <summary>
        ''' Returns the first hold whose Entity equals target, or Nothing when none does.
        ''' </summary>
        Private Shared Function FindRecord(target As Object) As VisibilityHold
            Dim result As VisibilityHold
            For Each record As VisibilityHold In _audioCues
                If ObjectsEqual(record.Entity, target) Then
                    result = record
                    Return result
                End If
            Next
            result = Nothing
            Return result
        End Function

        ''' <summary>
        ''' Unlike the other two TryRemove methods, no cleanup call runs before the entry is dropped
        ''' from _blipRecords.
        ''' </summary>
        Public Shared Function TryRemoveItem(target As Object) As Boolean
            Dim i As Short = CShort(CountTimedPushes(_blipRecords) - 1)
            While i >= 0
                If ObjectsEqual(_blipRecords(i).Entity, target) Then
                    RemoveTimedPushAt(_blipRecords, i)
                    Return True
                End If
                i -= CShort(1)
            End While
            Return False
        End Function

        ''' <summary>
        ''' When the optional arguments are left out, the push attaches at SKEL_ROOT with an empty
        ''' label.
        ''' </summary>
        Public Shared Function CreatePlacedEntity(owner As Object, offset As Vector3, duration As Integer, Optional attachBone As Bone = Bone.SKEL_ROOT, Optional label As String = "") As TimedPush
            Return New TimedPush(CType(owner, Entity), offset, duration, attachBone, label)
        End Function

        ''' <summary>
        ''' Returns the last PendingEntries item without removing it, and Nothing when the list is
        ''' empty.
        ''' </summary>
        Public Shared Function TakeLastQueued() As FollowerGroup
            Dim result As FollowerGroup
            If CountFollowerGroups(PendingEntries) <= 0 Then
                result = Nothing
            Else
                result = PendingEntries(CountFollowerGroups(PendingEntries) - 1)
            End If
            Return result
        End Function

        ''' <summary>
        ''' The loop ends only when target holds as many items as source. When clear is False, items
        ''' already in target count toward that total. Next(0, source.Count) picks an index from 0
        ''' to Count-1. For example, with source {a, b, c} and clear True, draws of 2, 2, 0, 1 give
        ''' target {c, a, b}.
        ''' </summary>
        Public Shared Sub FillRandomUnique(source As List(Of Object), ByRef target As List(Of Object), clear As Boolean)
            If clear Then
                target.Clear()
            End If
            While target.Count < source.Count
                Dim index As Integer = GetRandom().Next(0, source.Count)
                If Not target.Contains(source(index)) Then
                    target.Add(source(index))
                End If
            End While
        End Sub

        ''' <summary>
        ''' The result is a unit vector with X pitch tilting it up or down and Z yaw turning it in
        ''' the horizontal plane. For example, rotation (0, 0, 90) gives yaw 90 and a scale of 1, so
        ''' the result is (-1, 0, 0).
        ''' </summary>
        Public Shared Function RotationToDirection(rotation As Vector3) As Vector3
            Dim yaw As Double = ToRadians(rotation.Z)
            Dim pitch As Double = ToRadians(rotation.X)
            ' Scaling the horizontal parts by |cos pitch| keeps the length at 1, because sin² +
            ' cos² = 1.
            Dim scale As Double = AbsoluteValue(Cosine(pitch))
            Dim result As Vector3
            result.X = CSng(-Sine(yaw) * scale)
            result.Y = CSng(Cosine(yaw) * scale)
            result.Z = CSng(Sine(pitch))
            Return result
        End Function

        Public Shared Function GetHeading(direction As Vector3) As Double
            ' Vector3 is a structure passed ByVal, so zeroing Z and normalizing change only this
            ' copy. The heading therefore ignores any vertical tilt.
            direction.Z = 0.0F
            direction.Normalize()
            Return ToDegrees(-Atan2Angle(direction.X, direction.Y))
        End Function

        ''' <summary>
        ''' This uses the same horizontal formula as RotationToDirection with zero pitch. For
        ''' example, heading 90 gives (-1, 0, 0), and heading 0 gives (0, 1, 0).
        ''' </summary>
        Public Shared Function FromHeading(heading As Double) As Vector3
            heading = DegreesToRadians(heading)
            Return New Vector3() With { _
            .X = CSng(-System.Math.Sin(heading)), _
            .Y = CSng(Cosine(heading)), _
            .Z = 0.0F _
            }
        End Function

        ''' <summary>
        ''' Returns a rotation with Z taken from the horizontal bearing, X taken from the elevation
        ''' and Y set directly to the roll argument.
        ''' </summary>
        Public Shared Function WithRotation(direction As Vector3, roll As Double) As Vector3
            Dim result As Vector3
            direction = NormalizeVector(direction)
            result.Z = CSng(-ToDegrees(Atan2Angle(direction.X, direction.Y)))
            ' The vertical component goes into X and the horizontal length goes into Y, so the
            ' angle of this two-part vector measures how far the direction points up or down.
            Dim flat As Vector3 = NormalizeVector(New Vector3(direction.Z, New Vector3(direction.X, direction.Y, 0.0F).Length(), 0.0F))
            result.X = CSng(ToDegrees(Atan2Angle(flat.X, flat.Y)))
            result.Y = CSng(roll)
            Return result
        End Function

        Public Shared Function GetEntityValue(value As Object) As Integer
            ' The value is first converted to a string argument and then hashed by GET_HASH_KEY.
            Return [Function].Call(Of Integer)(Hash.GET_HASH_KEY, New InputArgument() { _
                    CType(StringToInputArgument(value), InputArgument) _
            })
        End Function

        Public Shared Function IsHandleValid(handle As Integer) As Boolean
            ' IS_MODEL_IN_CDIMAGE reports whether the model hash exists in the game's data.
            Return [Function].Call(Of Boolean)(Hash.IS_MODEL_IN_CDIMAGE, New InputArgument() { _
                    CType(ToIntArg(handle), InputArgument) _
            })
        End Function

        Public Shared Function IsObjectValid(value As Object) As Boolean
            ' Unlike IsHandleValid, this converts an arbitrary value with ToInt before the native
            ' check.
            Return [Function].Call(Of Boolean)(Hash.IS_MODEL_IN_CDIMAGE, New InputArgument() { _
                    CType(ToIntArg(ToInt(value)), InputArgument) _
            })
        End Function

        Public Shared Sub WaitUntilReady(model As Object, Optional modelHash As Long = -1L, Optional timeoutMs As Short = 100, Optional skipChecks As Boolean = True)
            Dim current As DateTime
            Dim elapsed As TimeSpan
            Dim started As DateTime
            ' A non-empty model argument overrides any modelHash passed in.
            If CompareStrings(model, "", False) <> 0 Then
                modelHash = ToInt(model)
            End If
            ' When checks are enabled and a check fails, the method returns silently without
            ' requesting the model.
            If Not skipChecks Then
                If Not [Function].Call(Of Boolean)(Hash.IS_MODEL_VALID, New InputArgument() { _
                        CType(ToIntArg(CInt(modelHash)), InputArgument) _
                    }) Then
                    Return
                End If
                If Not [Function].Call(Of Boolean)(Hash.IS_MODEL_IN_CDIMAGE, New InputArgument() { _
                        CType(ToIntArg(CInt(modelHash)), InputArgument) _
                    }) Then
                    Return
                End If
            End If
            CallNative(Hash.REQUEST_MODEL, New InputArgument() { _
                    CType(ToIntArg(CInt(modelHash)), InputArgument) _
                })
            ' The method polls every 5 frames until IsEntityReady passes or timeoutMs elapses. On
            ' timeout it simply returns, so callers must check readiness themselves. With the
            ' default of 100 ms, the wait is only a few polls.
            started = GetNow()
            While Not IsEntityReady(model, modelHash)
                current = GetNow()
                elapsed = current.Subtract(started)
                If elapsed.TotalMilliseconds >= timeoutMs Then
                    Return
                End If
                WaitFrames(5)
            End While
        End Sub
    End Class
End Namespace
