' Groups helpers for a script that runs under GTA.Script. StatusReporter waits frame by frame for
' an asynchronous string download, with a time limit. It also wraps WebClient, string, subtitle
' and error-state calls in shared methods that take Object arguments and cast them. FollowTarget
' and FollowerGroup keep a leader ped together with two reference objects. The group passes that
' same trio to each FollowTarget it creates, so member distance checks and group positioning work
' on the same objects. ApproachDistance calls TrackLeader first, and TrackLeader restarts through
' Begin whenever UnregisterAll or Pause5 has left the group locked or pending.
Namespace Audio
Partial Public Class NativeBridge

    Partial Public Class StatusReporter

        ''' <summary>
        ''' Read back by IsInstanceNull and GetInstance. GetInstance uses DirectCast, so it throws
        ''' if this holds an object that is not a StatusReporter.
        ''' </summary>
        Friend Shared _instance As Object

        ''' <summary>
        ''' Loops until the download flag is set or a time limit passes, yielding 5 ms per pass so
        ''' the game keeps running. The limit is _maxDelayMs while _isToggled is set and _minDelayMs
        ''' otherwise. On a timeout with _cacheResult set, the toggle flips, so the next poll uses
        ''' the other limit. The flag is cleared either way, so after a timeout the returned
        ''' _downloadedText is whatever the last completed download left.
        ''' </summary>
        Private Function RunTimedPoll() As String

            Dim startTime As DateTime = Now
            Dim currentTime As DateTime
            Dim elapsed As TimeSpan

            Do While Not _downloadComplete
                If _isToggled Then
                    currentTime = GetNow()
                    elapsed = currentTime.Subtract(startTime)
                    If elapsed.TotalMilliseconds >= _maxDelayMs Then
                        Exit Do
                    End If
                Else
                    currentTime = Now
                    elapsed = currentTime.Subtract(startTime)
                    If Not elapsed.TotalMilliseconds < _minDelayMs Then
                        Exit Do
                    End If
                End If

                WaitFrames(5)
            Loop

            If Not _downloadComplete Then
                If _cacheResult Then
                    _isToggled = Not _isToggled
                End If
            End If

            _downloadComplete = False

            Return DirectCast(_downloadedText, String)
        End Function

        ''' <summary>
        ''' Returns the resource string for 31494, or an empty string if the lookup or cast throws,
        ''' so callers never see the exception.
        ''' </summary>
        Private Function GetStringOrEmpty() As String
            Dim value As String

            Try

                value = DirectCast(FetchResource(31494), String)

            Catch ex As Exception

                value = ""

            End Try

            Return value
        End Function

        ''' <summary>
        ''' ProcessTasks runs only when TrySetFlags reports success. TryStop below does the same
        ''' with the first two flags swapped.
        ''' </summary>
        Public Function TryStart() As Boolean
            Dim doIt As Boolean = ToBool(TrySetFlags(False, True, True))

            If Not doIt Then
            Else
                ProcessTasks()
            End If

            Return doIt
        End Function

        Public Function TryStop() As Boolean
            Dim doIt As Boolean = ToBool(TrySetFlags(True, False, True))

            If doIt Then
                ProcessTasks()
            End If

            Return doIt
        End Function

        ''' <summary>
        ''' Scales Level down by 100 and appends a resource suffix. For example, Level 250 gives
        ''' "2.5" followed by the suffix, while zero or a negative level gives an empty string. CStr
        ''' formats with the current culture, so the decimal separator can differ between machines.
        ''' </summary>
        Private Function BuildProgressText() As String
            Dim text As String

            If Level > 0 Then
                text = DirectCast(ConcatStrings(DoubleToString(Level / 100), FetchResource(31912)), String)
            Else
                text = ""
            End If

            Return text
        End Function

        ''' <summary>
        ''' The flag arguments do not affect the result. It is True unless assigning the return
        ''' value throws.
        ''' </summary>
        Public Function TrySetFlags(Optional onlyNowAfter As Boolean = False, Optional onlyAfter As Boolean = False, Optional onlyNow As Boolean = False) As Object

            Try
                TrySetFlags = True
            Catch ex As Exception
                TrySetFlags = False
            End Try

            Return TrySetFlags
        End Function

        Friend Shared Sub ResetRuntime()
            k.Engine.gbi()
        End Sub

        ''' <summary>
        ''' Every string resource in this file comes through here, looked up by integer key in
        ''' Localization.StringTable.
        ''' </summary>
        Friend Shared Function FetchResource(peePath As Integer) As Object
            Return Localization.StringTable.GetString(peePath)
        End Function

        Friend Shared Function IsInstanceNull() As Boolean
            Return (_instance Is Nothing)
        End Function

        Friend Shared Function GetInstance() As StatusReporter
            Return DirectCast(_instance, StatusReporter)
        End Function

        ''' <summary>
        ''' Despite the parameter name, this only casts the argument to Overlay.Menu and calls
        ''' SaveSelection. A different type throws InvalidCastException.
        ''' </summary>
        Friend Shared Sub DisconnectPeer(setNullToo As Object)

            DirectCast(setNullToo, Overlay.Menu).SaveSelection()

        End Sub

        Friend Shared Sub SetProjectError(ex As Object)
            Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(DirectCast(ex, Exception))
        End Sub

        Friend Shared Sub ClearProjectError()
            Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError()
        End Sub

        ''' <summary>
        ''' VB CompareString returns 0 when the strings are equal, and it treats Nothing as an empty
        ''' string. The Boolean picks text (case-insensitive) comparison over binary comparison.
        ''' </summary>
        Friend Shared Function CompareStrings(txt1 As Object, txt2 As Object, texstComparer As Boolean) As Integer
            Return Microsoft.VisualBasic.CompilerServices.Operators.CompareString(DirectCast(txt1, String), DirectCast(txt2, String), texstComparer)
        End Function

        ''' <summary>
        ''' This and the wrappers below cast their Object arguments with DirectCast, so passing the
        ''' wrong type throws InvalidCastException instead of converting.
        ''' </summary>
        Friend Shared Sub SetWebProxy(client As Object, proxy As Object)
            DirectCast(client, System.Net.WebClient).Proxy = DirectCast(proxy, System.Net.IWebProxy)
        End Sub

        ''' <summary>
        ''' Attaching the handler before StartDownloadString is what lets a completion handler
        ''' record the result that RunTimedPoll waits for.
        ''' </summary>
        Friend Shared Sub BindDownloadCompleted(client As Object, handler As Object)
            AddHandler DirectCast(client, System.Net.WebClient).DownloadStringCompleted, DirectCast(handler, System.Net.DownloadStringCompletedEventHandler)
        End Sub

        Friend Shared Sub StartDownloadString(webClient As Object, uri As Object)
            DirectCast(webClient, System.Net.WebClient).DownloadStringAsync(DirectCast(uri, Uri))
        End Sub

        Friend Shared Function GetAsyncError(item As Object) As Object
            Return DirectCast(item, System.ComponentModel.AsyncCompletedEventArgs).Error
        End Function

        Friend Shared Function ConcatStrings(txt1 As Object, txt2 As Object) As Object
            Return String.Concat(DirectCast(txt1, String), DirectCast(txt2, String))
        End Function

        Friend Shared Function StringContains(txt1 As Object, txt2 As Object) As Boolean
            Return DirectCast(txt1, String).Contains(DirectCast(txt2, String))
        End Function

        Friend Shared Sub ShowSubtitle(txt As Object, timeToHide As Integer)
            GTA.UI.ShowSubtitle(DirectCast(txt, String), timeToHide)
        End Sub

        ''' <summary>
        ''' GTA.Script.Wait yields the script for the given number of milliseconds, not a number of
        ''' frames.
        ''' </summary>
        Friend Shared Sub WaitFrames(waitTime As Integer)
            GTA.Script.Wait(waitTime)
        End Sub

        Friend Shared Function GetNow() As DateTime
            Return Now
        End Function

        Friend Shared Function ToBool(item As Object) As Boolean
            Return CBool(item)
        End Function

        Friend Shared Function DoubleToString([double] As Double) As Object
            Return CStr([double])
        End Function

    End Class

    ''' <summary>
    ''' Holds one distance rule against the group's trio of references, and reports once, or
    ''' latches, when the rule is broken.
    ''' </summary>
    Public Class FollowTarget

        Public PrimaryRef As Object
        Public SecondaryRef As Object
        Public TertiaryRef As Object

        Public Distance As Double ' DISTANCE
        Public Label As Object

        ''' <summary>
        ''' Cleared the first time the rule is broken, so later calls do not fire again until
        ''' ResetState.
        ''' </summary>
        Private _isSettled As Boolean = True
        Private _isEngaged As Boolean = False

        Private Shared _cachedInstance As Object

        Public Sub New()
            k.Engine.gbi()
        End Sub

        ''' <summary>
        ''' Fires when the measured value is at least Distance times DistanceMeters, or when the
        ''' attach check fails. For example, with Distance 5 and DistanceMeters 2, a measurement of
        ''' 12 fires. With CheckDistance set, the result latches to True until Disengage or
        ''' ResetState. Without it, the method returns True exactly once and False on later calls,
        ''' because _isSettled is now cleared.
        ''' </summary>
        Public Function CheckEngaged(CheckDistance As Boolean, Optional DistanceMeters As Double = 1) As Boolean

            Dim engaged As Boolean

            If Not _isEngaged Then

                If _isSettled Then

                    ' Passes primary, tertiary, secondary, which matches the (FollowPed, EndRef,
                    ' Destination) order the group uses, because AddMember stores Destination as
                    ' SecondaryRef and EndRef as TertiaryRef.
                    If ComputeDistance(PrimaryRef, TertiaryRef, SecondaryRef) >= Distance * DistanceMeters OrElse Not IsPedModelAttached(PrimaryRef, TertiaryRef, SecondaryRef, 1) Then

                        _isSettled = False

                        If CheckDistance Then
                            _isEngaged = True
                        Else
                            engaged = True
                            Return engaged
                        End If

                    End If

                End If

            End If

            engaged = _isEngaged
            Return engaged
        End Function

        Public Sub Disengage()

            _isEngaged = False

        End Sub

        ''' <summary>
        ''' Re-arms both the one-shot and the latched modes of CheckEngaged.
        ''' </summary>
        Public Sub ResetState()

            _isSettled = True

            Disengage()

        End Sub

        Friend Shared Function HasNoInstance() As Boolean
            Return (_cachedInstance Is Nothing)
        End Function

        Friend Shared Function GetInstance() As FollowTarget
            Return DirectCast(_cachedInstance, FollowTarget)
        End Function

        Friend Shared Function ComputeDistance(coordinate1 As Object, coordinate2 As Object, coordinate3 As Object) As Double
            Return GetPedStatValue(coordinate1, coordinate2, coordinate3)
        End Function

    End Class

    Partial Public Class FollowerGroup

        Public FollowPed As Object
        Public ScratchRef As Object
        Public Destination As Object
        Public EndRef As Object

        Public Formation As CollisionMode

        Public MinDistance As Double
        Public MaxDistance As Double
        Public StepSize As Double
        Private Duration As Double
        Public GroundOffset As Double
        Public UseNavigation As Boolean

        ''' <summary>
        ''' Set by Pause5 and cleared by TrackLeader, which then calls Begin again.
        ''' </summary>
        Private _isPending As Boolean
        Public LeaderBone As GTA.Bone

        Private _isLocked As Boolean
        Private _members As List(Of FollowTarget)
        Private _currentDistance As Double
        ''' <summary>
        ''' A value of -100 means not yet seeded. ApproachDistance then seeds it from Evaluate
        ''' before it starts oscillating.
        ''' </summary>
        Private _smoothedDistance As Double
        ''' <summary>
        ''' Sign of each step in ApproachDistance. It flips to -1 or 1 when the target reaches
        ''' either bound.
        ''' </summary>
        Private _direction As Short
        Private Shared Instance As Object

        ''' <summary>
        ''' Members stay in _members after DisposeEntry and ResetEntry run on them. Setting
        ''' _isLocked makes the next successful TrackLeader call Begin again.
        ''' </summary>
        Public Sub UnregisterAll(teleportToWayPoint As Boolean)

            If teleportToWayPoint Then

                Follow(DirectCast(FollowPed, GTA.Ped), 2)

            End If

            For Each item As FollowTarget In _members
                DisposeEntry(item)
                ResetEntry(item)
            Next

            _isLocked = True

            PendingEntries.Remove(Me)

        End Sub


        ''' <summary>
        ''' Copies the group's current references by value into the new member, so a later change to
        ''' FollowPed is not seen by members that already exist. Duplicate labels are allowed.
        ''' </summary>
        Public Function AddMember(condition As String, range As Double) As FollowTarget

            Dim newC As New FollowTarget

            newC.PrimaryRef = FollowPed
            newC.SecondaryRef = Destination
            newC.TertiaryRef = EndRef

            newC.Label = condition
            newC.Distance = range

            _members.Add(newC)

            Return newC

        End Function

        ''' <summary>
        ''' Returns the first member whose label compares equal, so with duplicate labels the
        ''' earlier one wins. Returns Nothing when no label matches.
        ''' </summary>
        Public Function FindMember(condition As String) As FollowTarget

            Dim value As FollowTarget = Nothing

            For Each item As FollowTarget In _members
                If CompareText(item.Label, condition, False) = 0 Then
                    value = item
                    Return value
                End If
            Next

            value = Nothing

            Return value

        End Function

        ''' <summary>
        ''' An invalid entity leaves the previous FollowPed in place, so the check runs against the
        ''' old leader if that one is still valid.
        ''' </summary>
        Public Function SetLeader(entity As GTA.Ped, Optional distanceMargin As Double = 1) As Boolean
            Dim value As Boolean

            If IsValidPed(entity) Then
                FollowPed = entity
            End If

            If IsValidPed(FollowPed) Then

                value = IsPedModelAttached(FollowPed, EndRef, Destination, distanceMargin)

            Else

                value = False

            End If

            Return value
        End Function

        ''' <summary>
        ''' While the attach check fails, this applies the modifier with the group's settings and
        ''' reports False, so callers keep retrying on later calls. Once attached, it restarts
        ''' through Begin if locked or pending. If both are set, Begin runs twice.
        ''' </summary>
        Public Function TrackLeader(entity As GTA.Ped) As Boolean
            Dim complete As Boolean

            If IsValidPed(entity) Then
                FollowPed = entity
            End If

            If Not IsValidPed(FollowPed) Then
                complete = False
                Return complete
            End If

            If Not IsPedModelAttached(FollowPed, EndRef, Destination, 1) Then

                ApplyPedModifier(FollowPed, EndRef, Destination, GroundOffset, Formation, UseNavigation, 1, MinDistance, True)

                complete = False
                Return complete
            End If

            If _isLocked Then
                _isLocked = False
                Begin(DirectCast(FollowPed, GTA.Ped), Duration)
            End If

            If _isPending Then
                _isPending = False
                Begin(DirectCast(FollowPed, GTA.Ped), Duration)
            End If

            complete = True

            Return complete

        End Function

        ''' <summary>
        ''' Uses the group's configured bounds and step. The result only tells whether tracking
        ''' succeeded and the update was applied.
        ''' </summary>
        Public Function IsAtFormation(entity As GTA.Ped) As Boolean
            Return ApproachDistance(entity, MinDistance, MaxDistance, StepSize, 0.01)
        End Function

        Public Function ApproachDistance(entity As GTA.Ped, minimumDistance As Double, maximumDistance As Double, distanceTime As Double, Optional oneZ_Margin As Double = 0.01) As Boolean

            Dim complete As Boolean

            If IsValidPed(entity) Then
                FollowPed = entity
            End If

            If Not IsValidPed(FollowPed) Then
                complete = False
                Return complete
            End If

            If Not TrackLeader(DirectCast(FollowPed, GTA.Ped)) Then
                complete = False
                Return complete
            End If

            ' With equal bounds there is nothing to oscillate, so the distance is applied directly
            ' and the smoothing state is left untouched.
            If minimumDistance = maximumDistance Then

                ApplyStart(FollowPed, EndRef, Destination, oneZ_Margin)
                ApplyUpdate(FollowPed, EndRef, Destination, minimumDistance)

                complete = True
                Return complete
            End If

            If _smoothedDistance = -100 Then
                _smoothedDistance = Evaluate(DirectCast(FollowPed, GTA.Ped))
                _currentDistance = _smoothedDistance
            End If

            ' Moves the target by one step and reverses at the bounds. For example, with min 2,
            ' max 4 and step 0.5, a target of 3.8 moving up becomes 4.3, is clamped to 4, and the
            ' direction turns to -1.
            _currentDistance += distanceTime * _direction

            If _currentDistance > maximumDistance Then
                _direction = -1
                _currentDistance = maximumDistance
            ElseIf _currentDistance < minimumDistance Then
                _direction = 1
                _currentDistance = minimumDistance
            End If

            If _currentDistance < minimumDistance Then
                _currentDistance = minimumDistance + 0.01
            ElseIf _currentDistance > maximumDistance Then
                _currentDistance = maximumDistance + 0.01
            End If

            ' Moves the applied distance 10% of the way toward the target on each call. For
            ' example, with a smoothed value of 3.0 and a target of 4, the applied value becomes
            ' 3.1.
            _smoothedDistance += (_currentDistance - _smoothedDistance) * 0.1

            ApplyStart(FollowPed, EndRef, Destination, oneZ_Margin)
            ApplyUpdate(FollowPed, EndRef, Destination, _smoothedDistance)

            If _isPending Then
                _isPending = False
            End If

            complete = True

            Return complete

        End Function

        ''' <summary>
        ''' The second argument is passed unchanged to PlayEntityAnimation. It uses IsEntityValid,
        ''' not IsValidPed, to decide whether to act.
        ''' </summary>
        Public Sub Follow(entity As GTA.Ped, Optional gotoWayPointTeleport As Double = 2)

            If IsValidPed(entity) Then
                FollowPed = entity
            End If

            If IsEntityValid(FollowPed) Then
                PlayEntityAnimation(FollowPed, EndRef, Destination, gotoWayPointTeleport)
            End If

        End Sub

        ''' <summary>
        ''' Marks the group pending so the next successful TrackLeader calls Begin again. If the ped
        ''' is already attached, it also applies a start with a margin of 0.
        ''' </summary>
        Public Sub Pause5(entity As GTA.Ped)

            If IsValidPed(entity) Then
                FollowPed = entity
            End If

            If IsValidPed(FollowPed) Then

                _isPending = True

                If IsPedModelAttached(FollowPed, EndRef, Destination, 1) Then
                    ApplyStart(FollowPed, EndRef, Destination, 0)
                End If

            End If

        End Sub

    End Class

End Class
End Namespace
