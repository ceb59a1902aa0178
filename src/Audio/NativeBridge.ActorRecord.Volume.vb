' Sets the volume and stereo direction of an ActorRecord that plays through one of three back-ends
' chosen by CurrentState: a ScriptHost entity, an AudioClip queue or a WPF MediaPlayer.
' ComputeAngleFactor is the per-position update. It stores the new Position, scales
' ComputeAttenuation by a direction factor, and pushes attenuation times _gain to the active
' back-end. It also sets IsFaded when the product drops to near silence and clears it when sound
' returns. SetVolume writes the _gain that ComputeAngleFactor multiplies by, and the many small
' shared helpers cast Object handles to their concrete types. OverlayState is a plain holder of
' display fields.
Imports System.Management
Imports System.Windows.Media
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Microsoft.VisualBasic.CompilerServices
Imports Scripts2

Namespace Audio
Partial Public Class NativeBridge

    Partial Public Class ActorRecord

        ''' <summary>
        ''' Shared by every ActorRecord and read through HasNoSession and GetSession, so it must
        ''' hold Nothing or an ActorRecord, or GetSession's cast throws InvalidCastException.
        ''' </summary>
        Private Shared _activeSession As Object

        ''' <summary>
        ''' Returns the level applied to the back-end for listener position o, or 0.0 when nothing
        ''' was applied; 1.0 comes back unchanged on the two early bypasses.
        ''' </summary>
        Function ComputeAngleFactor(o As Vector3) As Double
            Try
                Dim cameraRotation As Vector3
                Dim cameraPosition As Vector3

                ' The IsEnabled bypass returns before Position, the back-end or IsFaded is
                ' touched.
                If IsEnabled Then

                    Return 1.0

                End If

                cameraRotation = GetCameraRotation()

                cameraPosition = GetCameraPosition(False)

                ' A missing handle for the current back-end, or any other state, returns 0.0 and
                ' leaves Position and IsFaded as they were; an ambient ScriptHost returns 1.0 the
                ' same way.
                If CurrentState = PlaybackState.ScriptHost Then

                    If Entity Is Nothing Then

                        Return 0.0

                    End If

                    If CType(Entity, ScriptHost).IsAmbient Then

                        Return 1.0

                    End If

                ElseIf CurrentState = PlaybackState.AudioClip Then

                    If Queue Is Nothing Then

                        Return 0.0

                    End If

                ElseIf CurrentState = PlaybackState.MediaPlayer Then

                    If Player Is Nothing Then

                        Return 0.0

                    End If

                Else

                    Return 0.0

                End If

                'definindo a posicao
                Position = o

                Dim attenuation As Double = ComputeAttenuation()

                'direcao
                If IsEnabled2 Then

                    ' The heading of the camera position value is compared with the heading of
                    ' Position minus the camera rotation value, and GetHeadingDelta turns the pair
                    ' into a signed angle.
                    Dim angle As Double = GetHeadingDelta(GetVectorMagnitude(cameraPosition), GetVectorMagnitude(SubtractVectors(Position, cameraRotation)))

                    ' Angles past ±90 are folded to the front and damped to between 0.7 and 1: 120
                    ' becomes 60, and max(0.7, 60/90 = 0.667) gives a factor of 0.7; -150 becomes
                    ' -30, and max(0.7, 0.333) again gives 0.7.
                    If angle > 90.0 Then

                        angle = 180.0 - angle

                        attenuation *= MinValue(1.0, MaxValue(0.7, angle / 90.0))

                    ElseIf angle < -90.0 Then

                        angle = -180.0 - angle

                        ' System.Math.Min gives the same result as MinValue on the other branch.
                        attenuation *= System.Math.Min(1.0, MaxValue(0.7, AbsValue(angle) / 90.0))

                    End If

                    ' After folding, 60 degrees gives a pan of 0.667 and -30 gives -0.333; an
                    ' AudioClip gets no pan, only the level below.
                    Dim pan As Double = angle / 90.0

                    If CurrentState = PlaybackState.ScriptHost Then

                        SetSourceLevel(Entity, pan)

                    ElseIf CurrentState = PlaybackState.MediaPlayer Then

                        SetPlayerBalance(Player, pan)

                    End If

                End If

                ' A product at or below 0.0001 counts as silent: attenuation 0.01 with _gain 0.005
                ' gives 0.00005, so the record is marked faded and no volume is sent.
                If attenuation * _gain > 0.0001 Then

                    ' On leaving the faded state, Refresh(False) runs only if the record has not
                    ' finished.
                    If IsFaded Then

                        IsFaded = False

                        If Not IsFinished() Then

                            Refresh(False)

                        End If

                    End If

                    If CurrentState = PlaybackState.ScriptHost Then

                        SetSourceFade(Entity, attenuation * _gain)

                    ElseIf CurrentState = PlaybackState.AudioClip Then

                        SetQueueVolume(Queue, attenuation * _gain)

                    ElseIf CurrentState = PlaybackState.MediaPlayer Then

                        SetPlayerVolume(Player, attenuation * _gain)

                    End If

                    Return attenuation * _gain

                Else

                    ' The flag flips once per transition, so Activate(False) runs only on the step
                    ' that first goes silent, and only if IsFinished is true then.
                    If Not IsFaded Then

                        IsFaded = True

                        If IsFinished() Then

                            Activate(False)

                        End If

                    End If

                    Return 0.0

                End If

            Catch ex As Exception

            End Try

            ' Any exception inside the update is swallowed and reported as silence.
            Return 0.0

        End Function

        ''' <summary>
        ''' Reads back the level last stored on the active back-end, which for a ScriptHost is the
        ''' value ComputeAngleFactor sent through SetSourceFade.
        ''' </summary>
        Function GetVolume2() As Single

            Try

                If CurrentState = PlaybackState.ScriptHost Then

                    If Entity IsNot Nothing Then

                        Return CSng(GetSourceFade(Entity))

                    End If

                ElseIf CurrentState = PlaybackState.AudioClip Then

                    If Queue IsNot Nothing Then

                        Return CSng(CType(Queue, AudioClip).GetVolume())

                    End If

                ElseIf CurrentState = PlaybackState.MediaPlayer Then

                    If Player IsNot Nothing Then

                        Return CSng(GetPlayerVolume(Player))

                    End If

                End If

            Catch ex As Exception

            End Try

            ' With no handle for the current state, or on an exception, 1 is returned.
            Return 1

        End Function

        ''' <summary>
        ''' Sets the gain that later ComputeAngleFactor calls multiply by; with no handle for the
        ''' current state, nothing changes.
        ''' </summary>
        Sub SetVolume(o As Single)

            Try

                If CurrentState = PlaybackState.ScriptHost Then

                    ' A ScriptHost only records _gain; its level changes on the next
                    ' ComputeAngleFactor call through SetSourceFade.
                    If Entity IsNot Nothing Then

                        _gain = o

                    End If

                ElseIf CurrentState = PlaybackState.AudioClip Then

                    If Queue IsNot Nothing Then

                        SetQueueVolume(Queue, o)

                        _gain = o

                    End If

                ElseIf CurrentState = PlaybackState.MediaPlayer Then

                    ' For the MediaPlayer the player volume is set and stored in _gain, and
                    ' ComputeAngleFactor writes attenuation * _gain to Volume.
                    If Player IsNot Nothing Then

                        SetPlayerVolume(Player, o)

                        _gain = o

                    End If

                End If

            Catch ex As Exception

            End Try

        End Sub

        '-----------------------------------
        '-----------------------------------

        Friend Shared Function HasNoSession() As Boolean

            ' True until something assigns the shared session.
            Return (_activeSession Is Nothing)

        End Function

        Friend Shared Function GetSession() As ActorRecord

            ' CType of Nothing yields Nothing, so callers should check HasNoSession first.
            Return CType(_activeSession, ActorRecord)

        End Function

        Friend Shared Function ReadSourceValue(o As Object) As Double

            ' ReadSourceValue and WriteSourceValue read and set a ScriptHost's rate through
            ' GetRate and SetPlaybackRate.
            Return CType(o, ScriptHost).GetRate()

        End Function

        Friend Shared Sub WriteSourceValue(o As Object, [as] As Double)

            CType(o, ScriptHost).SetPlaybackRate([as])

        End Sub


        ' The WPF MediaPlayer (and its Duration) is named only inside these helpers, kept out of
        ' line, so the other back-ends run where PresentationCore cannot load (Mono).
        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Sub OpenMedia(o As Object, [as] As Object)

            ' [as] must be a Uri, or the cast throws.
            CType(o, MediaPlayer).Open(CType([as], Uri))

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Function NewPlayer() As Object

            ' Returned as Object so callers hold the player without naming the WPF type.
            Return New MediaPlayer()

        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Sub PausePlayer(o As Object)

            CType(o, MediaPlayer).Pause()

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Function GetPlayerPosition(o As Object) As TimeSpan

            Return CType(o, MediaPlayer).Position

        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Function GetPlayerVolume(o As Object) As Double

            Return CType(o, MediaPlayer).Volume

        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Sub SetPlayerVolume(o As Object, [as] As Double)

            ' The WPF MediaPlayer volume runs from 0 to 1.
            CType(o, MediaPlayer).Volume = [as]

        End Sub

        Friend Shared Sub SetQueueVolume(o As Object, [as] As Double)

            CType(o, AudioClip).SetVolume([as])

        End Sub

        Friend Shared Sub ResetSource(o As Object)

            CType(o, ScriptHost).Pause2()

        End Sub


        Friend Shared Sub RecordError(o As Object)

            ' Puts the exception into the Visual Basic Err object; ClearError empties it again.
            ProjectData.SetProjectError(CType(o, Exception))

        End Sub

        Friend Shared Sub ClearError()

            Err.Clear()

        End Sub

        Friend Shared Sub ResetSharedState()

            k.Engine.Reset()

        End Sub

        Friend Shared Function GetCachedState() As Object

            Return BuildStatusText()

        End Function

        Friend Shared Function CountSources(o As Object) As Integer

            ' CountSources and RemoveSourceAt both expect a List(Of ScriptHost); after RemoveAt,
            ' later items shift down one index, and an index out of range throws
            ' ArgumentOutOfRangeException.
            Return CType(o, List(Of ScriptHost)).Count

        End Function

        Friend Shared Sub RemoveSourceAt(o As Object, [as] As Integer)

            CType(o, List(Of ScriptHost)).RemoveAt([as])

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Function PlayerHasAudio(o As Object) As Boolean

            Return CType(o, MediaPlayer).HasAudio

        End Function

        Friend Shared Sub ApplySourceValue(o As Object, [as] As Double)

            CType(o, ScriptHost).SeekTo([as])

        End Sub

        Friend Shared Function GetCurrentTime() As Date

            ' Local time, not UTC.
            Return Now

        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Sub SetPlayerPosition(o As Object, [as] As TimeSpan)

            CType(o, MediaPlayer).Position = [as]

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Sub PlayPlayer(o As Object)

            CType(o, MediaPlayer).Play()

        End Sub

        Friend Shared Sub StartSource(o As Object)

            CType(o, ScriptHost).Stop2()

        End Sub

        Friend Shared Sub StartQueue(o As Object)

            CType(o, AudioClip).Pause4()

        End Sub

        Friend Shared Function RoundValue(o As Double) As Double

            ' Math.Round without a mode rounds halves to even, so 2.5 gives 2 and 3.5 gives 4.
            Return System.Math.Round(o)

        End Function

        Friend Shared Sub AdvanceQueue(o As Object)

            CType(o, AudioClip).Stop3()

        End Sub

        Friend Shared Function TrySetSourceValue(o As Object, [as] As Double) As Boolean

            Return CType(o, ScriptHost).WaitForPosition([as])

        End Function

        Friend Shared Function IsQueueReady(o As Object) As Boolean

            Return CType(o, AudioClip).IsStalled()

        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Function IsDurationLess(o As System.Windows.Duration, [as] As System.Windows.Duration) As Boolean

            Return o < [as]

        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Function GetNaturalDuration(o As Object) As System.Windows.Duration

            Return CType(o, MediaPlayer).NaturalDuration

        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Function HasPlayerEnded(o As Object) As Boolean

            ' True while the position, converted implicitly to a Duration, is less than the
            ' natural duration, or when that duration's text matches string 30012 under a
            ' case-sensitive binary comparison.
            Return IsDurationLess(GetPlayerPosition(o), GetNaturalDuration(o)) OrElse CompareStrings(GetNaturalDuration(o).ToString(), Localization.StringTable.GetString(30012), False) = 0

        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Function PlayerHasLength(o As Object) As Boolean

            ' HasTimeSpan is false for the Automatic and Forever durations, which carry no length.
            Return GetNaturalDuration(o).HasTimeSpan

        End Function

        Friend Shared Function CompareStrings(o As Object, [as] As Object, by As Boolean) As Integer

            ' The third argument selects text comparison; False gives a binary, case-sensitive
            ' comparison that returns a negative value, 0 or a positive value.
            Return Operators.CompareString(DirectCast(o, String), DirectCast([as], String), by)

        End Function

        Friend Shared Sub ResetSourceState(o As Object)

            CType(o, ScriptHost).Close2()

        End Sub

        Friend Shared Sub ClearQueue(o As Object)

            CType(o, AudioClip).Release()

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Sub StopPlayer(o As Object)

            CType(o, MediaPlayer).Stop()

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Sub ClosePlayer(o As Object)

            CType(o, MediaPlayer).Close()

        End Sub

        Friend Shared Function IsQueueValid(o As Object) As Boolean

            ' IsQueueValid gives the same answer as IsEntityValid for the handle.
            Return IsEntityValid(o)

        End Function

        Friend Shared Function GetEntityPosition(o As Object) As Vector3

            ' The handle must be a GTA.Entity, or the cast throws.
            Return CType(o, GTA.Entity).Position

        End Function

        Friend Shared Function GetCurrentPosition() As Vector3

            ' Returns the same value that ComputeAngleFactor stores in cameraRotation.
            Return GetCameraRotation()

        End Function


        Friend Shared Function MinValue(o As Double, [as] As Double) As Double

            Return System.Math.Min(o, [as])

        End Function


        Friend Shared Function GetVectorMagnitude(o As Vector3) As Double

            ' GetVectorMagnitude returns GetHeading of the vector, and ComputeAngleFactor compares
            ' two of these values through GetHeadingDelta.
            Return GetHeading(o)

        End Function

        Friend Shared Function SubtractVectors(o As Vector3, [as] As Vector3) As Vector3

            Return o - [as]

        End Function

        Friend Shared Function GetHeadingDelta(o As Double, [as] As Double) As Double

            Return GetAngleDifference(o, [as])

        End Function


        Friend Shared Function MaxValue(o As Double, [as] As Double) As Double

            Return System.Math.Max(o, [as])

        End Function

        Friend Shared Function AbsValue(o As Double) As Double

            Return System.Math.Abs(o)

        End Function

        Friend Shared Sub SetSourceLevel(o As Object, [as] As Double)

            ' ComputeAngleFactor sends the pan to this ScriptHost SetVolume call, and the level
            ' goes separately through SetSourceFade.
            CType(o, ScriptHost).SetVolume([as])

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Friend Shared Sub SetPlayerBalance(o As Object, [as] As Double)

            ' The pan passed here is a MediaPlayer Balance value, where -1 is full left and 1 is
            ' full right.
            CType(o, MediaPlayer).Balance = [as]

        End Sub

        Friend Shared Sub SetSourceFade(o As Object, [as] As Double)

            ' Receives attenuation times _gain from ComputeAngleFactor; GetSourceFade reads it
            ' back through GetVolume.
            CType(o, ScriptHost).AdjustVolume([as])

        End Sub

        Friend Shared Function GetSourceFade(o As Object) As Double

            Return CType(o, ScriptHost).GetVolume()

        End Function

    End Class

Partial Public Class OverlayState

        ''' <summary>
        ''' Until assigned, the Double fields are 0 and the Color fields hold the default Color
        ''' value, Color.Empty.
        ''' </summary>
        Public Brightness As Double
        Public Contrast As Double
        Public LineSpacing As Double


        Public PrimaryColor As System.Drawing.Color
        Public BackColor As System.Drawing.Color
        Private _lineWidth As Double
        Private _charWidth As Double

        Public Hue As Double
        Public Lightness As Double

        Private _itemHeight As Double

        ''' <summary>
        ''' Labels starts as Nothing, so readers must check it before use.
        ''' </summary>
        Public Labels As List(Of String)

        ''' <summary>
        ''' One shared value for all OverlayState instances, held as Object, so readers cast it to
        ''' the type they expect.
        ''' </summary>
        Friend Shared SharedCache As Object


    End Class

End Class
End Namespace
