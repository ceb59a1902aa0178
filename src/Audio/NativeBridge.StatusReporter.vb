' Wraps an audio file for playback and polls a web resource, inside nested classes of
' NativeBridge. AudioClip opens a file and routes it through a WaveChannel32 volume and position
' stage into a DirectSound output. It guards most of its control calls with IsActive, so a clip
' that failed to open does nothing. StatusReporter builds a URL from resource strings and starts
' an asynchronous string download whose completion handler fills _downloadedText. It then calls
' RunTimedPoll and compares that text against a stored value to choose what to show. TimedPush
' holds small helpers that forward to NativeBridge and the entity API.
Imports System.Net
Imports System.IO
Imports NAudio.Wave

Namespace Audio
Partial Public Class NativeBridge

    Partial Public Class TimedPush
        ''' <summary>
        ''' Delegates to NativeBridge.IsPedEntity, so the check it applies is defined there.
        ''' </summary>
        Friend Shared Function CheckObject(ByVal entity As Object) As Boolean
            Return NativeBridge.IsPedEntity(entity)
        End Function

        Friend Shared Function GetZeroVector() As GTA.Math.Vector3
            Return GTA.Math.Vector3.Zero
        End Function

        ''' <summary>
        ''' Both arguments are cast with DirectCast, so a non-entity or non-string argument throws
        ''' InvalidCastException instead of returning an index.
        ''' </summary>
        Friend Shared Function GetBoneIndex4(ByVal entity As Object, ByVal boneName As Object) As Integer
            Return DirectCast(entity, GTA.Entity).GetBoneIndex(DirectCast(boneName, String))
        End Function
    End Class

    ''' <summary>
    ''' Playback chain is file reader, then WaveChannel32, then DirectSoundOut; volume and seeks go
    ''' through the middle stage while play, pause and stop act on the output.
    ''' </summary>
    Public Class AudioClip
        Private _stream As WaveStream
        Private _waveSource As WaveChannel32
        Private _output As DirectSoundOut
        Public FadeDuration As Double
        Public IsActive As Boolean
        ''' <summary>
        ''' Position seen at the previous IsStalled call; Reset sets it to -1 so the next check
        ''' counts as movement and restamps _lastCheckTime.
        ''' </summary>
        Private _lastPosition As Double
        Private _lastCheckTime As Date

        Public Sub New(ByVal fileName As String)
            ' A file that cannot be opened, or no sound device, leaves IsActive False, and the
            ' caller drops the clip.
            Try
                _stream = New AudioFileReader(fileName)
                _waveSource = New WaveChannel32(_stream)
                _output = New DirectSoundOut()
                _output.Init(_waveSource)
                IsActive = True
            Catch ex As Exception
                IsActive = False
            End Try
        End Sub

        ''' <summary>
        ''' Expects a clip whose constructor succeeded, since it calls into all three fields without
        ''' checking IsActive; the output is disposed first, before the sources it reads from.
        ''' </summary>
        Public Sub Release()
            _output.Dispose()
            _waveSource.Close()
            _waveSource.Dispose()
            _stream.Close()
            _stream.Dispose()
        End Sub

        Public Sub SetVolume(ByVal volume As Double)
            If Not IsActive Then
                Exit Sub
            End If
            _waveSource.Volume = CSng(volume)
        End Sub

        Public Function GetVolume() As Double
            Dim result As Double
            If Not IsActive Then
                Return 0
            End If
            result = _waveSource.Volume
            Return result
        End Function

        Public Sub Reset(Optional ByVal rewind As Boolean = True)
            If Not IsActive Then
                Exit Sub
            End If
            ' A clip whose volume is zero or below is not restarted at all, so SetVolume must be
            ' given a positive value before Reset has any effect.
            If _waveSource.Volume <= 0 Then
                Exit Sub
            End If
            ' With rewind False, playback resumes from the current position, for example after
            ' Pause4.
            If rewind Then
                _waveSource.Seek(0L, SeekOrigin.Begin)
            End If
            _lastPosition = -1
            _output.Play()
        End Sub

        ' Esta função retorna em qual tempo em milissegundos a música está tocando atualmente
        Public Function GetPositionMs() As Integer
            Dim v As Double

            If Not IsActive Then
                Return 0
            End If

            ' Time is read from the underlying file reader, which WaveChannel32 positions when
            ' seeking; CInt rounds, so 1234.6 ms returns 1235.
            Dim u As TimeSpan = _stream.CurrentTime
            v = u.TotalMilliseconds
            Return CInt(v)
        End Function

        Public Sub SetPositionMs(ByVal milliseconds As Integer)
            ' Setar a posição
            If Not IsActive Then
                Exit Sub
            End If
            ' The TimeSpan constructor takes days, hours, minutes, seconds and milliseconds, and
            ' values above 999 carry over, so 90500 seeks to 1 min 30.5 s.
            _waveSource.CurrentTime = New TimeSpan(0, 0, 0, 0, milliseconds)
        End Sub

        ' Pausar a música
        Public Sub Pause4()
            If IsActive Then
                _output.Pause()
            End If
        End Sub

        Public Sub Stop3()
            If IsActive Then
                _output.Stop()
            End If
        End Sub

        ' EstaEmExecucao
        Public Function IsStalled() As Boolean
            If Not IsActive Then
                Return False
            End If

            ' Returns False once the position has stayed the same for more than 50 ms since it
            ' last moved; for example, moved at 0 ms, same at 30 ms gives True, same at 80 ms
            ' gives False.
            If _waveSource.Position = _lastPosition Then
                Dim v As Date = Now()
                Dim w As TimeSpan = v.Subtract(_lastCheckTime)
                If w.TotalMilliseconds > 50 Then
                    Return False
                End If
            Else
                ' Timestamp only on movement, so the 50 ms window runs from the last observed
                ' change, not the last call.
                _lastCheckTime = Now()
            End If

            _lastPosition = _waveSource.Position
            ' Position and Length are byte counts of the 32-bit float output, so reaching the end
            ' returns False even while the position is still updating.
            Return _waveSource.Position < _waveSource.Length
        End Function
    End Class

    Partial Public Class StatusReporter
        Private _isRunning As Boolean
        Private _owner As Object
        Private _elapsedSeconds As Double
        Private _timeoutSeconds As Double
        Private _isCancelled As Boolean
        Private _attempt As Integer
        Private _hasError As Boolean
        Private _isPaused As Boolean
        Private _isQueued As Boolean
        Private _startedAt As Date
        Private _isVerified As Boolean
        Private _isFinished As Boolean
        Private _isConnected As Boolean
        Private _bytesRead As Integer
        Private _isRetrying As Boolean
        Private _isStarted As Boolean
        Public Level As Short
        Public DownloadTasks As List(Of Overlay.Menu)
        Public FilePath As Object
        Public Target As Object
        Private _proxyAddress As String
        Private _proxyPort As Integer
        Private _cacheResult As Boolean
        Private _downloadComplete As Boolean
        Private _downloadedText As String
        Private _minDelayMs As Integer
        Private _maxDelayMs As Integer
        Private _isToggled As Boolean
        Public IsEnabled As Boolean
        Private _isDisposed As Boolean
        Private _isLoaded As Boolean

        Public Sub Initialize()
        End Sub

        Public Sub OnUpdate()
        End Sub

        Public Sub OnEnter()
        End Sub

        Public Sub OnExit()
        End Sub

        ''' <summary>
        ''' Hands each task to DisconnectPeer in list order; a DownloadTasks that was never assigned
        ''' makes For Each throw.
        ''' </summary>
        Private Sub ProcessTasks()
            For Each task As Overlay.Menu In DownloadTasks
                DisconnectPeer(task)
            Next
        End Sub

        ''' <summary>
        ''' Lookup errors, including a non-string result failing DirectCast, become an empty string;
        ''' the other Read helpers follow the same pattern.
        ''' </summary>
        Private Function LoadConfigValue() As String
            Dim result As String
            Try
                result = DirectCast(FetchResource(30414), String)
            Catch ex As Exception
                result = ""
            End Try
            Return result
        End Function

        Private Function ReadResource() As String
            Dim result As String
            Try
                result = Localization.StringTable.GetString(30468)
            Catch ex As Exception
                result = ""
            End Try
            Return result
        End Function

        Private Function ReadText() As String
            Dim result As String
            Try
                result = DirectCast(FetchResource(30504), String)
            Catch ex As Exception
                result = ""
            End Try
            Return result
        End Function

        Public Sub RunDownload()
            Dim ini As New App.Ini.IniFile(LoadConfigValue(), "")
            ' FilePath must hold a String or Nothing, since DirectCast on any other type throws.
            NativeBridge.DrawLabel(FetchResource(30526), DirectCast(FilePath, String), False, DirectCast(FetchResource(3370), String), True, 0.3, 0, 80)
        End Sub

        Private Function ReadContent() As String
            Dim result As String
            Try
                result = ReadValue()
            Catch ex As Exception
                result = ""
            End Try
            Return result
        End Function

        Private Sub StartRequest(ByVal url As String, ByVal headers As WebHeaderCollection, ByVal cacheResult As Boolean)
            ' Seeds _downloadedText with the stored value, so if no download succeeds the later
            ' comparison in IsDownloadComplete sees that value, not leftover text.
            _downloadedText = ReadContent()
            _downloadComplete = False
            _cacheResult = cacheResult
            Dim client As New WebClient()
            ' A proxy is set only when both an address and a non-zero port are present; a Nothing
            ' address compares equal to "" in Visual Basic, so it also skips the proxy.
            If _proxyAddress <> "" Then
                If _proxyPort <> 0 Then
                    client.Proxy = New WebProxy(_proxyAddress, _proxyPort)
                End If
            End If
            ' Handler is attached before DownloadStringAsync starts, so the completion cannot be
            ' missed.
            AddHandler client.DownloadStringCompleted, AddressOf OnDownloadCompleted
            ' IsDownloadComplete passes Nothing here, which sends no custom headers.
            client.Headers = headers
            client.DownloadStringAsync(New Uri(url))
        End Sub

        ''' <summary>
        ''' On cancel or error this leaves _downloadComplete False and _downloadedText at the value
        ''' StartRequest seeded.
        ''' </summary>
        Private Sub OnDownloadCompleted(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs)
            If e.Cancelled Then
                Exit Sub
            End If
            If e.Error IsNot Nothing Then
                Exit Sub
            End If
            Dim result As String = e.Result
            _downloadComplete = True
            _downloadedText = result
        End Sub

        Private Function BuildUrl() As String
            Dim result As String
            Try
                ' Any exception collapses the whole URL to an empty string, and New Uri then
                ' throws UriFormatException in StartRequest.
                result = ReadHost() & Localization.StringTable.GetString(30578)
            Catch ex As Exception
                result = ""
            End Try
            Return result
        End Function

        Private Function ReadHost() As String
            Dim result As String
            Try
                ' _isToggled picks between two host resources.
                If _isToggled Then
                    result = DirectCast(FetchResource(30692), String)
                Else
                    result = DirectCast(FetchResource(30596), String)
                End If
            Catch ex As Exception
                result = ""
            End Try
            Return result
        End Function

        Public Function IsDownloadComplete() As Boolean
            ' The request runs in the background, so RunTimedPoll is called before _downloadedText
            ' is read.
            StartRequest(BuildUrl(), Nothing, True)
            RunTimedPoll()
            ' When StringContains matches the downloaded text against the stored value, the label
            ' is drawn and False is returned; otherwise True, with the empty subtitle shown on
            ' both paths.
            If StringContains(_downloadedText, ReadContent()) Then
                ShowSubtitle("", 100)
                NativeBridge.DrawLabel(ReadValue(), DirectCast(FilePath, String), False, Localization.StringTable.GetString(3370), True, 0.3, 0, 80)
                Return False
            End If
            ShowSubtitle("", 100)
            Return True
        End Function

        Private Function ReadValue() As String
            Dim result As String
            Try
                result = DirectCast(FetchResource(30764), String)
            Catch ex As Exception
                result = ""
            End Try
            Return result
        End Function
    End Class

End Class
End Namespace
