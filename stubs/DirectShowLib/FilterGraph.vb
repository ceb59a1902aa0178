' Stand-in for the DirectShow filter graph: a plain playback device, no sound is decoded or played.
' RenderFile reads the file's length with NAudio's file readers; then the device keeps the
' run, pause and stop state, rate, volume and balance, and a position that moves with the clock
' while running and stops at the stop position (by default the end of the file).

Imports System.IO
Imports System.Runtime.InteropServices
Imports NAudio.Wave

Namespace DirectShowLib

    Public Class FilterGraph
        Implements IGraphBuilder, IMediaControl, IBasicAudio, IMediaSeeking, IMediaPosition

        Private Const S_OK As Integer = 0
        Private Const E_POINTER As Integer = &H80004003
        Private Const E_INVALIDARG As Integer = &H80070057
        Private Const E_FAIL As Integer = &H80004005
        Private Const TicksPerSecond As Double = 10000000.0

        Private Enum GraphState
            Stopped
            Paused
            Running
        End Enum

        Private _state As GraphState = GraphState.Stopped
        Private _duration As Double
        Private _stopPosition As Double
        ' Position in seconds at _clock's last restart; while running it moves by elapsed time × rate.
        Private _position As Double
        Private ReadOnly _clock As New Stopwatch()
        Private _rate As Double = 1.0
        Private _volume As Integer
        Private _balance As Integer

        Public Function RenderFile(file As String, playList As String) As Integer Implements IGraphBuilder.RenderFile
            If file Is Nothing Then Return E_POINTER
            Dim length As Double
            Try
                length = ReadDuration(file)
            Catch ex As Exception
                Dim hr As Integer = Marshal.GetHRForException(ex)
                Return If(hr < 0, hr, E_FAIL)
            End Try
            _clock.Reset()
            _state = GraphState.Stopped
            _duration = length
            _stopPosition = length
            _position = 0.0
            Return S_OK
        End Function

        ''' <summary>The file's length in seconds, from the NAudio reader for its kind.</summary>
        Private Shared Function ReadDuration(file As String) As Double
            Dim reader As WaveStream
            Select Case Path.GetExtension(file).ToLowerInvariant()
                Case ".wav"
                    reader = New WaveFileReader(file)
                Case ".aif", ".aiff"
                    reader = New AiffFileReader(file)
                Case ".mp3"
                    reader = New Mp3FileReader(file, Function(format) New Mp3LengthOnly(format))
                Case Else
                    ' Like DirectShow's source filter, a RIFF/WAVE file is known by its first bytes
                    ' whatever its name.
                    If IsWaveFile(file) Then
                        reader = New WaveFileReader(file)
                    Else
                        reader = New AudioFileReader(file)
                    End If
            End Select
            Using reader
                Return reader.TotalTime.TotalSeconds
            End Using
        End Function

        Private Shared Function IsWaveFile(file As String) As Boolean
            Dim header(11) As Byte
            Using stream As New FileStream(file, FileMode.Open, FileAccess.Read)
                If stream.Read(header, 0, 12) < 12 Then Return False
            End Using
            Return Text.Encoding.ASCII.GetString(header, 0, 4) = "RIFF" AndAlso Text.Encoding.ASCII.GetString(header, 8, 4) = "WAVE"
        End Function

        ''' <summary>The frame decoder that NAudio's MP3 reader asks for: it names the decoded format
        ''' so the reader can count the length, and decodes nothing (the device plays no sound).</summary>
        Private NotInheritable Class Mp3LengthOnly
            Implements IMp3FrameDecompressor

            Private ReadOnly _format As WaveFormat

            Public Sub New(format As WaveFormat)
                _format = New WaveFormat(format.SampleRate, 16, format.Channels)
            End Sub

            Public ReadOnly Property OutputFormat As WaveFormat Implements IMp3FrameDecompressor.OutputFormat
                Get
                    Return _format
                End Get
            End Property

            Public Function DecompressFrame(frame As Mp3Frame, dest As Byte(), destOffset As Integer) As Integer Implements IMp3FrameDecompressor.DecompressFrame
                Throw New NotSupportedException()
            End Function

            Public Sub Reset() Implements IMp3FrameDecompressor.Reset
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class

        ''' <summary>The position now, in seconds.</summary>
        Private Function CurrentSeconds() As Double
            Dim position As Double = _position
            If _state = GraphState.Running Then
                position += _clock.Elapsed.TotalSeconds * _rate
            End If
            Return System.Math.Max(0.0, System.Math.Min(position, _stopPosition))
        End Function

        ''' <summary>Fixes the moving position at its current value and restarts the clock from it.</summary>
        Private Sub Settle()
            _position = CurrentSeconds()
            _clock.Restart()
        End Sub

        Public Function Run() As Integer Implements IMediaControl.Run
            Settle()
            _state = GraphState.Running
            Return S_OK
        End Function

        Public Function Pause() As Integer Implements IMediaControl.Pause
            Settle()
            _state = GraphState.Paused
            Return S_OK
        End Function

        Public Function [Stop]() As Integer Implements IMediaControl.Stop
            Settle()
            _state = GraphState.Stopped
            Return S_OK
        End Function

        Public Function put_Volume(volume As Integer) As Integer Implements IBasicAudio.put_Volume
            If volume < -10000 OrElse volume > 0 Then Return E_INVALIDARG
            _volume = volume
            Return S_OK
        End Function

        Public Function get_Volume(ByRef volume As Integer) As Integer Implements IBasicAudio.get_Volume
            volume = _volume
            Return S_OK
        End Function

        Public Function put_Balance(balance As Integer) As Integer Implements IBasicAudio.put_Balance
            If balance < -10000 OrElse balance > 10000 Then Return E_INVALIDARG
            _balance = balance
            Return S_OK
        End Function

        Public Function SetPositions(current As DsLong, currentFlags As AMSeekingSeekingFlags, [stop] As DsLong, stopFlags As AMSeekingSeekingFlags) As Integer Implements IMediaSeeking.SetPositions
            Settle()
            If [stop] IsNot Nothing AndAlso (stopFlags And AMSeekingSeekingFlags.AbsolutePositioning) <> 0 Then
                _stopPosition = System.Math.Max(0.0, System.Math.Min([stop].ToInt64() / TicksPerSecond, _duration))
            End If
            If current IsNot Nothing AndAlso (currentFlags And AMSeekingSeekingFlags.AbsolutePositioning) <> 0 Then
                _position = System.Math.Max(0.0, System.Math.Min(current.ToInt64() / TicksPerSecond, _duration))
            End If
            Return S_OK
        End Function

        Public Function SetRate(rate As Double) As Integer Implements IMediaSeeking.SetRate
            If rate <= 0.0 Then Return E_INVALIDARG
            Settle()
            _rate = rate
            Return S_OK
        End Function

        Public Function put_Rate(rate As Double) As Integer Implements IMediaPosition.put_Rate
            Return SetRate(rate)
        End Function

        Public Function get_Rate(ByRef rate As Double) As Integer Implements IMediaPosition.get_Rate
            rate = _rate
            Return S_OK
        End Function

        Public Function get_Duration(ByRef duration As Double) As Integer Implements IMediaPosition.get_Duration
            duration = _duration
            Return S_OK
        End Function

        Public Function get_CurrentPosition(ByRef position As Double) As Integer Implements IMediaPosition.get_CurrentPosition
            position = CurrentSeconds()
            Return S_OK
        End Function
    End Class

End Namespace
