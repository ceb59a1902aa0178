' Wraps DirectShow calls and forwards a few Math and GC calls behind shared helpers that take
' Object arguments, cast them to the needed interface and return the HRESULT unchecked. The nested
' ActionSettings class holds a list of overlay menus. TryPlay and TryPause call RunTutorial and,
' only on success, pass every menu to ClearDjState. CheckReady builds a request from a base, a
' path chosen by AutoRepeat and the encoded Endpoint, then waits for the result and stores it in
' Caption, which BuildLowerKey later reads.
Imports DirectShowLib

Namespace Scripts2
Partial Public Class ScriptHost

    Friend Shared Function RoundValue(ByVal value As Double) As Double
        Return Math.Round(value)
    End Function

    Friend Shared Function BoxDsLong(ByVal value As Long) As Object
        ' CType uses the conversion DsLong defines from Long; the result is boxed as Object so
        ' callers can hand it straight to SetMediaPositions.
        Return CType(value, DsLong)
    End Function

    Friend Shared Function SetMediaPositions(ByVal seeking As Object, ByVal current As Object, ByVal currentFlags As AMSeekingSeekingFlags, ByVal stopPosition As Object, ByVal stopFlags As AMSeekingSeekingFlags) As Integer
        ' Both position arguments must already be DsLong instances, such as those from BoxDsLong,
        ' or DirectCast throws InvalidCastException.
        Return DirectCast(seeking, IMediaSeeking).SetPositions(DirectCast(current, DsLong), currentFlags, DirectCast(stopPosition, DsLong), stopFlags)
    End Function

    Friend Shared Function PauseMedia(ByVal control As Object) As Integer
        Return DirectCast(control, IMediaControl).Pause()
    End Function

    Friend Shared Function StopMedia(ByVal control As Object) As Integer
        Return DirectCast(control, IMediaControl).Stop()
    End Function

    Friend Shared Function SetBalance(ByVal audio As Object, ByVal balance As Integer) As Integer
        ' The balance is passed through unclamped; DirectShow expects -10000 (full left) to 10000
        ' (full right).
        Return DirectCast(audio, IBasicAudio).put_Balance(balance)
    End Function

    Friend Shared Function AbsoluteValue(ByVal value As Double) As Double
        Return Math.Abs(value)
    End Function

    Friend Shared Function SetVolume(ByVal audio As Object, ByVal volume As Integer) As Integer
        ' The volume is passed through unclamped; DirectShow takes hundredths of a decibel, where
        ' 0 is full volume and -10000 is silence.
        Return DirectCast(audio, IBasicAudio).put_Volume(volume)
    End Function

    Friend Shared Function SetRate2(ByVal position As Object, ByVal rate As Double) As Integer
        Return DirectCast(position, IMediaPosition).put_Rate(rate)
    End Function

    Friend Shared Sub CollectGarbage()
        ' Forces a blocking collection of all generations, so calling it often stalls the caller.
        GC.Collect()
    End Sub

    Partial Public Class ActionSettings

        Public Declare Auto Sub AddBoneDraw Lib "DismembermentASI.asi" (ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer)
        Public Declare Auto Sub RemoveBoneDraw Lib "DismembermentASI.asi" (ByVal p0 As Integer)
        Private IsInitialized As Boolean
        Private Endpoint As Object
        Private MinScale As Double
        Private _lastMinute As Double
        Private IsLocked As Boolean
        Private _startSecond As Integer
        Private IsDirty As Boolean
        Private Aborted As Boolean
        Private IsReadOnly As Boolean
        Private _lastUpdate As Date
        Private IsLoaded As Boolean
        Private IsSaving As Boolean
        Private IsCancelled As Boolean
        Private Index As Integer
        Private IsExpanded As Boolean
        Private Finished As Boolean
        Private Caption As Object
        Public ShowOverlay As Boolean
        Private IsEnabledFlag As Boolean
        Private IsHighlighted As Boolean
        Private IsChecked As Boolean
        Private IsDefault As Boolean
        Private _lastUpdated As Date
        Private Prefix As Object
        Private Heading As Object
        Private DownloadComplete As Boolean
        Private Content As Object
        Private Footer As Object
        Private ProxyPort As Integer
        Private ForceReload As Boolean
        Private MaxWidth As Integer
        Private MaxIntervalMs As Integer
        Public IsMuted As Boolean
        Public Port As Short
        Public AutoRepeat As Boolean
        Private PreviousValue As Object
        Private IsAnimated As Boolean
        Private HasShadow As Boolean
        Private StartedAt As Date
        Private LastUpdated As Date
        Private Checksum As Integer
        Private IntervalSeconds As Short
        Private HasError As Boolean
        Public _entries As List(Of Overlay.Menu)
        Public Title As Object
        Public Owner As Object
        Private _confirmKey As Windows.Forms.Keys
        Private _cancelKey As Windows.Forms.Keys
        Private _menuKey As Windows.Forms.Keys
        Private Key4 As Windows.Forms.Keys
        Private _helpKey As Windows.Forms.Keys
        Public IsActive As Boolean
        Public LastValue As Object
        Private Interval As Integer
        Private HasDuration As Boolean
        Private Counter As Integer
        Private IsDefaultInterval As Boolean
        Private IsRunning As Boolean
        Friend Shared SharedHolder As Object

        ''' <summary>
        ''' The menus in _entries are the ones whose selection ProcessEntries saves and whose labels
        ''' HandleInput changes; callers add them.
        ''' </summary>
        Public Sub New()
            ' StartFaRoutine runs before _entries is assigned, so the list is still Nothing while
            ' it runs.
            StartFaRoutine()
            _entries = New List(Of Overlay.Menu)
        End Sub

        ''' <summary>
        ''' The server base address; AutoRepeat picks the second of the two.
        ''' </summary>
        Private Function ComposeLabel() As String
            ' Any exception while reading or converting the value yields an empty string, so the
            ' request URL then starts with the path alone.
            Try
                If AutoRepeat Then
                    Return CStr(GetNativeValue(30692))
                Else
                    Return CStr(GetNativeValue(30596))
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Encodes a value, such as the machine id, for a URL query.
        ''' </summary>
        Private Function BuildMask(ByVal value As String) As String
            Return System.Net.WebUtility.UrlEncode(value)
        End Function

        Private Sub ProcessEntries()
            ' Menus are visited in insertion order; changing _entries inside ClearDjState would
            ' make the For Each throw.
            For Each entry As Overlay.Menu In _entries
                ClearDjState(entry)
            Next
        End Sub

        Private Function CheckReady() As Boolean
            PrepareInput(False, False)
            If AutoRepeat Then
                ' AutoRepeat decides two things: the base returned by ComposeLabel and whether the
                ' path comes from the string table or from GetNativeValue.
                DownloadString(CStr(JoinThree(ComposeLabel(), Localization.StringTable.GetString(35028), BuildMask(CStr(Endpoint)))), Nothing, False)
            Else
                DownloadString(CStr(JoinThree(ComposeLabel(), GetNativeValue(35000), BuildMask(CStr(Endpoint)))), Nothing, False)
            End If
            ' Content is read only after WaitForContent returns. Caption keeps the untrimmed text,
            ' and only the prefix test uses a trimmed copy.
            WaitForContent()
            Caption = Content
            If StartsWithText(CStr(Content).Trim(), GetNativeValue(35046)) Then
                Return False
            End If
            Return True
        End Function

        Private Function BuildLowerKey() As String
            ' CheckReady should run first to set Caption; while Caption is Nothing, VB
            ' concatenation treats it as empty and only the suffix is resolved.
            Return CStr(ResolveObject(CStr(Caption) & CStr(GetNativeValue(35118)))).ToLower()
        End Function

        Public Function ReadMediaName() As String
            Dim result As String
            Try
                ' If building the name throws, a second suffix is used. RecordError and
                ' ClearRecordedError are paired so the recorded error does not outlive this call.
                result = CStr(JoinTwo(PreviousValue, GetNativeValue(35144)))
            Catch ex As Exception
                RecordError(ex)
                result = CStr(JoinTwo(PreviousValue, GetNativeValue(35160)))
                ClearRecordedError()
            End Try
            Return result
        End Function

        Public Function TryPlay() As Boolean
            ' Only the first two RunTutorial flags differ from TryPause. On failure, false is
            ' returned and the menus are left untouched.
            Dim rs As Boolean = CBool(RunTutorial(False, True, True))
            If Not rs Then Return rs
            ProcessEntries()
            Return rs
        End Function

        Public Function TryPause() As Boolean
            Dim rs As Boolean = ToBool(RunTutorial(True, False, True))
            If Not rs Then Return rs
            ProcessEntries()
            Return rs
        End Function

        Private Function FormatProgress() As String
            Dim result As String = ""
            Dim percent As Integer = 0
            ' Interval takes priority over Port, and any value of zero or below counts as unset.
            ' For example, Interval 0 and Port 150 give percent 150. VB's "/" divides as floating
            ' point, so the text is built from 1.5, not 1. With both unset, the result is an empty
            ' string.
            If Interval > 0 Then
                percent = Interval
            ElseIf Port > 0 Then
                percent = Port
            End If
            If percent > 0 Then
                result = CStr(DoubleToText(percent / 100)) & Localization.StringTable.GetString(31912)
            End If
            Return result
        End Function

    End Class

End Class
End Namespace
