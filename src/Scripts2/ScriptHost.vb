' Wraps a DirectShow filter graph that plays one media file for scripts. LoadMediaFile renders the
' file and stores the graph's control, audio, seeking and position interfaces in fields; every
' other member works through those fields, so it must run first, and Close2 clears them. Most
' members swallow errors silently, while Play, GetRate, SetPlaybackRate and Close2 raise
' PlaybackFailed from their catch blocks. WaitForPosition keeps _lastPosition and _retryCount
' between calls to judge whether playback has ended, and Play uses that to rewind before running
' again.
Imports System.Runtime.InteropServices
Imports DirectShowLib

Namespace Scripts2
    Partial Public Class ScriptHost
        ''' <summary>
        ''' The interface fields below are all casts of this one object, so they share its lifetime
        ''' and ReleaseGraph clears them together.
        ''' </summary>
        Private _graphBuilder As Object
        Public MediaControl As Object
        Public BasicAudio As Object
        Private _mediaSeeking As Object
        Public MediaPosition As Object
        Public SourceFile As Object
        Private Event PlaybackFailed As PlaybackCallback
        Public IsStopped As Boolean
        ''' <summary>
        ''' Scale between a 0 to 1 volume and DirectShow volume units, set to 2000 in the
        ''' constructor.
        ''' </summary>
        Private _volumeRange As Integer
        ''' <summary>
        ''' Reading from the previous WaitForPosition call, starting at -1 so the first real reading
        ''' never matches it.
        ''' </summary>
        Private _lastPosition As Double
        ''' <summary>
        ''' Counts WaitForPosition calls that saw an unchanged position; only Play, SeekTo and
        ''' reaching 10 reset it, so moving playback does not clear it.
        ''' </summary>
        Private _retryCount As Short
        Public IsActive As Boolean
        Public IsAmbient As Boolean

        ''' <summary>
        ''' Opens a media file: builds the DirectShow graph for it and keeps the graph's control,
        ''' audio, seeking and position interfaces. A file the graph cannot render throws.
        ''' </summary>
        Public Sub LoadMediaFile(ByVal file As String)
            Me.SourceFile = file
            Me._graphBuilder = New FilterGraph()
            ' DsError turns a failing HRESULT into an exception, so the interface fields below are
            ' assigned only after rendering succeeded.
            DsError.ThrowExceptionForHR(CType(Me._graphBuilder, IGraphBuilder).RenderFile(file, Nothing))
            Me.MediaControl = CType(Me._graphBuilder, IMediaControl)
            Me.BasicAudio = CType(Me._graphBuilder, IBasicAudio)
            Me._mediaSeeking = CType(Me._graphBuilder, IMediaSeeking)
            Me.MediaPosition = CType(Me._graphBuilder, IMediaPosition)
        End Sub

        Public Sub ResetRate(Optional ByVal rate As Double = 1.0)
            CType(Me._mediaSeeking, IMediaSeeking).SetRate(rate)
        End Sub

        Public Sub Play(ByVal restart As Boolean, Optional ByVal position As Double = 0.0)
            Me._retryCount = 0
            Me.IsStopped = False

            ' The constructor sets SourceFile to String.Empty, so nothing runs until a file has
            ' been loaded.
            If CStr(Me.SourceFile) <> "" Then
                Try
                    ' OrElse skips WaitForPosition on a restart, so its stall counter and last
                    ' reading are not advanced then.
                    If restart OrElse Me.WaitForPosition(position) Then
                        Me.SeekTo(0.0)
                    End If

                    DsError.ThrowExceptionForHR(CType(Me.MediaControl, IMediaControl).Run())
                Catch ex As Exception
                    RaiseEvent PlaybackFailed()
                End Try
            End If
        End Sub

        Public Sub SeekTo(ByVal position As Double)
            Try
                Me._retryCount = 0
                ' The rounded position is given both as the absolute current position and as the
                ' stop position with NoFlush; resetting _retryCount first restarts stall counting
                ' after the jump.
                SetMediaPositions(Me._mediaSeeking, BoxDsLong(CLng(RoundValue(position))), AMSeekingSeekingFlags.AbsolutePositioning, BoxDsLong(CLng(RoundValue(position))), AMSeekingSeekingFlags.NoFlush)
            Catch ex As Exception
            End Try
        End Sub

        Public Sub Stop2()
            ' The flag is set before touching the graph, so it holds even when the call below
            ' throws.
            Me.IsStopped = True

            Try
                If Me.MediaControl IsNot Nothing Then
                    PauseMedia(Me.MediaControl)
                End If
            Catch ex As Exception
            End Try
        End Sub

        Public Sub Pause2()
            Me.IsStopped = True

            Try
                If Me.MediaControl IsNot Nothing Then
                    StopMedia(Me.MediaControl)
                End If
            Catch ex As Exception
            End Try
        End Sub

        Public Function GetDuration() As Double
            Dim duration As Double = 0.0

            Try
                ' If the call fails, 0.0 is returned.
                CType(Me.MediaPosition, IMediaPosition).get_Duration(duration)
            Catch ex As Exception
            End Try

            Return duration
        End Function

        Public Function GetCurrentPosition() As Double
            Dim current As Double = 0.0

            Try
                CType(Me.MediaPosition, IMediaPosition).get_CurrentPosition(current)
            Catch ex As Exception
            End Try

            Return current
        End Function

        Public Sub SetVolume(ByVal volume As Double)
            Try
                ' For example, 0.5 times 2000 gives 1000.
                SetBalance(Me.BasicAudio, CInt(RoundValue(volume * Me._volumeRange)))
            Catch ex As Exception
            End Try
        End Sub

        Public Sub AdjustVolume(ByVal volume As Double)
            Try
                ' Acts only when the target differs from the current reading by more than 0.0001;
                ' 0.75 gives 0.75 * 2000 - 2000 = -500.
                If Not (AbsoluteValue(Me.GetVolume() - volume) <= 0.0001) Then
                    SetVolume(Me.BasicAudio, CInt(RoundValue(volume * Me._volumeRange - Me._volumeRange)))
                End If
            Catch ex As Exception
            End Try
        End Sub

        Public Function GetVolume() As Double
            Dim volume As Integer = 0

            Try
                CType(Me.BasicAudio, IBasicAudio).get_Volume(volume)
            Catch ex As Exception
            End Try

            ' A raw volume of -500 reads as 1 + -500 / 2000 = 0.75; if the call fails, volume
            ' stays 0 and 1.0 is returned.
            Return 1.0 + volume / Me._volumeRange
        End Function

        Public Sub New()
            Me._graphBuilder = Nothing
            Me.MediaControl = Nothing
            Me.BasicAudio = Nothing
            Me._mediaSeeking = Nothing
            Me.MediaPosition = Nothing
            Me.SourceFile = String.Empty
            Me.IsStopped = False
            Me._volumeRange = 2000
            Me._lastPosition = -1.0
            Me._retryCount = 0
        End Sub

        ''' <summary>
        ''' Returns True when playback counts as finished: the current position has reached the
        ''' duration, or the reading has not moved for the tenth counted time. With no graph, or on
        ''' any error, it also returns True.
        ''' </summary>
        Public Function WaitForPosition(ByVal position As Double) As Boolean
            Dim result As Boolean

            Try
                If Me.MediaPosition Is Nothing Then
                    result = True
                Else
                    Dim duration As Double = 0.0
                    Dim current As Double = 0.0

                    CType(Me.MediaPosition, IMediaPosition).get_Duration(duration)
                    CType(Me.MediaPosition, IMediaPosition).get_CurrentPosition(current)

                    Dim ended As Boolean = current >= duration

                    If Not ended Then
                        ended = Me._lastPosition = current

                        If ended Then
                            Me._retryCount += 1S

                            ' The first nine unchanged readings are forgiven; the tenth ends
                            ' playback and resets the count.
                            If Me._retryCount >= 10 Then
                                Me._retryCount = 0
                            Else
                                ended = False
                            End If
                        End If
                    End If

                    If ended AndAlso Not (position <= 0.0) Then
                        ' When position is above zero, an end also needs the previous reading
                        ' times 1000 to reach it: a previous 2.5 gives 2500, which is below 3000,
                        ' so playback is not ended.
                        If Not (Me._lastPosition * 1000.0 >= position) Then
                            ended = False
                        End If
                    End If

                    ' Stored after the checks, so the next call compares against this reading.
                    Me._lastPosition = current
                    result = ended
                End If
            Catch ex As Exception
                result = True
            End Try

            Return result
        End Function

        Public Function GetRate() As Double
            Dim rate As Double

            Try
                Dim current As Double = 1.0
                DsError.ThrowExceptionForHR(CType(Me.MediaPosition, IMediaPosition).get_Rate(current))
                rate = current
            Catch ex As Exception
                RaiseEvent PlaybackFailed()
                ' Falls back to normal speed after reporting the failure.
                rate = 1.0
            End Try

            Return rate
        End Function

        Public Sub SetPlaybackRate(ByVal rate As Double)
            Try
                DsError.ThrowExceptionForHR(SetRate2(Me.MediaPosition, rate))
            Catch ex As Exception
                RaiseEvent PlaybackFailed()
            End Try
        End Sub

        Public Sub Close2()
            Try
                Me.ReleaseGraph()
            Catch ex As Exception
                RaiseEvent PlaybackFailed()
            End Try
        End Sub

        Private Sub ReleaseGraph()
            Try
                ' The interface fields are cleared before the COM object they were cast from is
                ' released, so afterwards members reach Nothing and end in their catch blocks.
                Me._mediaSeeking = Nothing
                Me.MediaPosition = Nothing
                Me.MediaControl = Nothing
                Me.BasicAudio = Nothing
                Marshal.ReleaseComObject(Me._graphBuilder)
                Me._graphBuilder = Nothing
                CollectGarbage()
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace
