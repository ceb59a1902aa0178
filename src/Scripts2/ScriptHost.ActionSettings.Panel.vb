' Draws and drives a full-screen notice panel for the script and holds the player while a timed
' lock is active, ending once the licence result read by LoadSettings is accepted. RunTutorial is
' called repeatedly with flags and keeps its state in shared properties (IsSaving, IsLocked,
' IsDirty, IsEnabledFlag, Aborted, Finished) between calls. Each call reloads the state, decides
' whether the lock should start, draws the panel and then handles at most one action key. The
' small helpers below map the panel's keys to the calls they trigger and give the text shown for
' each key.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Scripts2
Partial Public Class ScriptHost

    Partial Public Class ActionSettings

        ''' <summary>
        ''' Returns True while the panel holds the player and False when it has nothing to show.
        ''' Most paths return IsLocked, so a lock stays active across calls until the countdown ends
        ''' or the state is reloaded as accepted.
        ''' </summary>
        Public Function RunTutorial(Optional ByVal checkNow As Boolean = False, Optional ByVal reloadSettings As Boolean = False, Optional ByVal collapse As Boolean = False) As Object
            ' IsHighlighted keeps the previous ShowOverlay value. This makes the overlay turning
            ' on set IsEnabledFlag once, on the change, and not on every call.
            Dim overlayOn As Boolean = ShowOverlay
            If overlayOn Then
                If Not IsHighlighted Then
                    IsEnabledFlag = True
                End If
            End If
            IsHighlighted = overlayOn
            If IsExpanded Then
                If collapse Then
                    IsExpanded = False
                End If
            End If
            If reloadSettings Then
                LoadSettings(False)
            End If
            ' IsSaving is set by the reload path further down and draws a separate prompt. This
            ' block does not return unless the reload finds the result accepted, so the normal
            ' lock logic below still runs in the same call.
            If IsSaving Then
                LoadSettings(False)
                If MinScale = 0 Then
                    IsSaving = False
                    Return False
                End If
                DrawRectangle(0.5, 0.5, 0.8, 0.8, MakeColor(180, 0, 0, 0))
                Overlay.Menu.DrawText(Title, 0.5, 0.3, Color.White, True, True, 0.3, 0, True, 80)
                If Not IsReadOnly AndAlso Not IsCancelled Then
                    If Audio.NativeBridge.IsKeyDown(_confirmKey) Then
                        ApplyAndVerify()
                    End If
                End If
                ' After a successful launch the one-second wait happens before IsSaving is
                ' cleared, so the prompt closes only once the page has opened.
                If Audio.NativeBridge.IsKeyDown(Keys.X) Then
                    If TryLaunch(ResolveSetting()) Then
                        WaitFrames(1000)
                        IsSaving = False
                    End If
                End If
                Overlay.Menu.DrawText(GetNativeValue(35180), 0.75, 0.15, Nothing, False, True, 0.3, 0, True, 80)
                If Not IsCancelled Then
                    Overlay.Menu.DrawText(CStr(GetNativeValue(35232)) & GetCloseKeyText() & Localization.StringTable.GetText(35316), 0.5, 0.485, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                    Overlay.Menu.DrawText(GetNativeValue(35390), 0.5, 0.52, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                Else
                    ToBool(Audio.NativeBridge.DrawLabel(ReadTextOrEmpty(), "", False, CStr(GetNativeValue(3370)), True, 0.3, 0, 80))
                End If
                ' Back closes the prompt and clears IsEnabledFlag, so the early return further
                ' down applies unless the overlay is on.
                If IsKeyPressed(Keys.Back) Then
                    IsEnabledFlag = False
                    IsSaving = False
                End If
            End If
            ' A reload that finds the result still unaccepted reopens the prompt and returns at
            ' once, skipping the timed lock for this call.
            If reloadSettings Then
                If MinScale <> 0 Then
                    IsSaving = True
                    ProcessEntries()
                    Return True
                End If
            End If
            If Not overlayOn AndAlso Not IsEnabledFlag Then
                Return False
            End If
            ' Index is set to 15 here, so the Mod tests below never divide by zero.
            LoadSettings(False)
            If MinScale = 0 Then
                Return False
            End If
            Dim elapsed As TimeSpan = GetProcessorTime(CurrentProcessHandle())
            ' Minutes is the minutes part of the process time (0–59), not TotalMinutes. With Index
            ' 15 the lock is due at minutes 0, 15, 30 and 45 of each hour of process time, and
            ' again after an hour has passed.
            Dim minutes As Double = elapsed.Minutes
            If minutes Mod Index = 0 OrElse IsLoaded OrElse (checkNow AndAlso IsLocked) Then
                ' _lastMinute lets a due minute fire only once, not on every call during that
                ' minute. At 15:20 of process time minutes is 15, the first call stores 15, and
                ' later calls in that minute are skipped until checkNow or IsLoaded forces the
                ' check again.
                If _lastMinute <> minutes OrElse checkNow OrElse IsLoaded Then
                    IsLoaded = False
                    _lastMinute = minutes
                    ' Finished is set when an aborted lock's countdown runs out. It makes the next
                    ' due minute pass without locking and is then cleared, so one lock period is
                    ' skipped.
                    If minutes Mod Index = 0 AndAlso Finished Then
                        Finished = False
                        Return False
                    End If
                    ' IsExpanded is set when Back dismisses the panel. A due minute then only
                    ' clears the enabled flag and leaves the lock state unchanged.
                    If IsExpanded Then
                        IsEnabledFlag = False
                        Return True
                    End If
                    If Aborted Then
                        Return True
                    End If
                    ' Starting the lock resets the countdown base and sets IsDirty, so the panel
                    ' is drawn even if IsEnabledFlag is off.
                    ProcessEntries()
                    _startSecond = 0
                    IsLocked = True
                    IsDirty = True
                    ' In read-only mode the panel still locks, but the player character is left
                    ' untouched.
                    If Not IsReadOnly Then
                        Audio.NativeBridge.SetEntityVisibility(GetPlayerCharacter(GetPlayer()), True, True)
                        DetachEntity(GTA.Game.Player.Character)
                        ClearAllTasks(GetPedTask(GetPlayerCharacter(GetPlayer())))
                        SetFrozen(GTA.Game.Player.Character, False)
                        WaitFrames(0)
                        GTA.Native.Function.Call(CType(13330284274827555877UL, GTA.Native.Hash), CType(GetPlayerCharacter(GetPlayer()), GTA.Ped))
                        StopCameraShake()
                        Audio.NativeBridge.ApplyPedModifier(GetPlayerCharacter(GetPlayer()), GetNativeValue(35574), Localization.StringTable.GetText(35604), 8, Audio.NativeBridge.CollisionMode.None, False, 1, 0, True)
                        GTA.Native.Function.Call(Of Boolean)(CType(3423943577717663365UL, GTA.Native.Hash), ToNativeString(Localization.StringTable.GetText(35640)), ToNativeInt(0))
                        GTA.Native.Function.Call(Of Boolean)(CType(18303473030733143449UL, GTA.Native.Hash), CStr(GetNativeValue(35640)), ToNativeInt(0))
                        GTA.Native.Function.Call(Of Boolean)(CType(8306253829043839218UL, GTA.Native.Hash), ToNativeString(Localization.StringTable.GetText(35640)), ToNativeInt(0))
                        WaitFrames(0)
                        InvokeNative(-1, GetNativeValue(35674), GetPlayerCharacter(GetPlayer()), GetNativeValue(35640))
                        Audio.NativeBridge.CreateEffectAt(GetPlayerCharacter(GetPlayer()), GetNativeValue(35696), GetNativeValue(2956), New GTA.Math.Vector3(0.1F, -0.1F, -0.1F), New GTA.Math.Vector3(90.0F, 0.0F, 0.0F), 1, 1)
                    End If
                End If
            End If
            If Not IsLocked Then
                Return False
            End If
            ' Seconds stays 0 unless Aborted, and it is only read in the Aborted branches below.
            Dim seconds As Integer = 0
            If Aborted Then
                elapsed = GetProcessorTime(CurrentProcessHandle())
                ' The rounded seconds since _startSecond. For example, a base of 100 and a process
                ' time of 151.2 seconds give 51, which is above 50, so the lock ends and Finished
                ' is set.
                seconds = CInt(RoundValue(elapsed.TotalSeconds - _startSecond))
                If seconds > 50 Then
                    _startSecond = 0
                    Aborted = False
                    IsLocked = False
                    Finished = True
                End If
            End If
            ' If Back hid the panel (IsDirty cleared) and nothing re-enabled it, the lock
            ' continues without drawing or key handling.
            If Not IsDirty AndAlso Not IsEnabledFlag Then
                Return IsLocked
            End If
            DrawRectangle(0.5, 0.5, 0.8, 0.8, MakeColor(180, 0, 0, 0))
            Overlay.Menu.DrawText(Title, 0.5, 0.3, GetWhiteColor(), True, True, 0.3, 0, True, 80)
            If IsKeyPressed(_confirmKey) Then
                ApplyAndVerify()
            End If
            If IsKeyPressed(Keys.X) Then
                If TryLaunch(ResolveSetting()) Then
                    WaitFrames(1000)
                End If
            End If
            If Aborted Then
                ' The countdown shows 50 minus the elapsed seconds. At 12 seconds it shows 38.
                Overlay.Menu.DrawText(JoinTwo(GetNativeValue(35720), CStr(50 - seconds)), 0.5, 0.5, GetWhiteColor(), True, True, 0.3, 0, True, 80)
            ElseIf IsReadOnly Then
                Overlay.Menu.DrawText(GetNativeValue(35746), 0.5, 0.5, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                If IsKeyPressed(Keys.F) Then
                    ProcessDownload()
                End If
            Else
                ' Reaching the normal panel closes any open reload prompt.
                IsSaving = False
                Overlay.Menu.DrawText(GetNativeValue(35180), 0.75, 0.15, Nothing, False, True, 0.3, 0, True, 80)
                If IsCancelled Then
                    Overlay.Menu.DrawText(ReadTextOrEmpty(), 0.5, 0.5, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                ElseIf Not IsDefaultInterval AndAlso Index > 0 Then
                    Overlay.Menu.DrawText(JoinThree(Localization.StringTable.GetText(35832), FormatProgress(), GetNativeValue(35894)), 0.5, 0.375, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                    Overlay.Menu.DrawText(JoinThree(GetNativeValue(35930), GetCloseKeyText(), GetNativeValue(35968)), 0.5, 0.425, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                    Overlay.Menu.DrawText(JoinThree(GetNativeValue(36048), GetNewKeyText(), GetNativeValue(36084)), 0.5, 0.47, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                    Overlay.Menu.DrawText(GetNativeValue(36216), 0.5, 0.5, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                    Overlay.Menu.DrawText(GetNativeValue(36314), 0.5, 0.525, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                    Dim extraLines As Short = 3
                    If HasDuration Then
                        Overlay.Menu.DrawText(Localization.StringTable.GetText(36484) & GetPrintKeyText() & CStr(GetNativeValue(36520)) & CStr(IntToText(Counter)) & CStr(GetNativeValue(36606)), 0.5, 0.57, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                        extraLines = CShort(extraLines + 1)
                    End If
                    If IsActive Then
                        Overlay.Menu.DrawText(CStr(GetNativeValue(36620)) & GetUndoKeyText() & CStr(GetNativeValue(36674)), 0.5, 0.625, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                    ElseIf Not IsRunning Then
                        Overlay.Menu.DrawText(JoinTwo(GetNativeValue(36742), LastValue), 0.5, 0.625, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                    End If
                Else
                    Overlay.Menu.DrawText(JoinThree(GetNativeValue(36784), FormatProgress(), GetNativeValue(36866)), 0.5, 0.45, Color.White, True, True, 0.3, 0, True, 80)
                    If Not IsDefaultInterval Then
                        Overlay.Menu.DrawText(Localization.StringTable.GetText(39122) & GetCloseKeyText() & Localization.StringTable.GetText(35316), 0.5, 0.55, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                        ' Line counts the rows already drawn so the optional rows stack 0.045
                        ' apart. With HasDuration and IsRunning both true, the running row lands
                        ' at 0.64 and the active row at 0.6 + 3 × 0.045 = 0.735.
                        Dim line As Short = 1
                        If HasDuration Then
                            Overlay.Menu.DrawText(JoinArray(New String() {CStr(GetNativeValue(39160)), GetPrintKeyText(), CStr(GetNativeValue(36520)), CStr(IntToText(Counter)), CStr(GetNativeValue(36606))}), 0.5, 0.595, Color.White, True, True, 0.3, 0, True, 80)
                            line = CShort(line + 1)
                        End If
                        If IsRunning Then
                            Overlay.Menu.DrawText(CStr(GetNativeValue(39196)) & GetHelpKeyText() & CStr(GetNativeValue(36932)), 0.5, 0.55 + line * 0.045, Color.White, True, True, 0.3, 0, True, 80)
                            line = CShort(line + 1)
                        End If
                        If IsActive Then
                            Overlay.Menu.DrawText(JoinThree(GetNativeValue(36620), GetUndoKeyText(), GetNativeValue(36674)), 0.5, 0.6 + line * 0.045, Color.White, True, True, 0.3, 0, True, 80)
                        ElseIf Not IsRunning Then
                            Overlay.Menu.DrawText(JoinTwo(Localization.StringTable.GetText(36742), LastValue), 0.5, 0.6 + line * 0.045, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                        End If
                    Else
                        Overlay.Menu.DrawText(JoinThree(GetNativeValue(36984), GetCloseKeyText(), GetNativeValue(35316)), 0.5, 0.55, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                        If Not IsRunning Then
                            Overlay.Menu.DrawText(GetNativeValue(37000), 0.5, 0.6, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                            Overlay.Menu.DrawText(GetNativeValue(37052), 0.5, 0.625, Color.White, True, True, 0.3, 0, True, 80)
                        End If
                    End If
                End If
            End If
            Overlay.Menu.DrawText(GetNativeValue(35390), 0.5, 0.75, GetWhiteColor(), True, True, 0.3, 0, True, 80)
            ' Each action key below clears IsEnabledFlag and returns straight after its action, so
            ' only one action is handled per call and Back is not checked on that call.
            If Not IsCancelled AndAlso Index > 0 Then
                If Audio.NativeBridge.IsKeyDown(_cancelKey) Then
                    IsEnabledFlag = False
                    Execute()
                    Return IsLocked
                End If
            End If
            If HasDuration Then
                ' The label confirming success appears only if TryInitialize reports that the
                ' server accepted the code, and only after a one-second wait.
                If IsKeyPressed(_menuKey) Then
                    IsEnabledFlag = False
                    Dim initialized As Boolean = False
                    If TryInitialize() Then
                        initialized = True
                    End If
                    If initialized Then
                        WaitFrames(1000)
                        Audio.NativeBridge.DrawLabel(Localization.StringTable.GetText(39252), CStr(Title), False, CStr(GetNativeValue(3370)), True, 0.3, 0, 80)
                    End If
                    Return IsLocked
                End If
            End If
            If IsRunning Then
                If IsKeyPressed(Key4) Then
                    IsEnabledFlag = False
                    Dim lowerKey As String = BuildLowerKey()
                    ' Builds the launch target from stored text pieces, the masked Endpoint, the
                    ' text from BuildLowerKey and Owner. The label is shown only if TryLaunch
                    ' succeeds.
                    If TryLaunch(CStr(JoinArray(New String() {CStr(GetNativeValue(37160)), BuildMask(CStr(Endpoint)), CStr(GetNativeValue(37316)), lowerKey, CStr(GetNativeValue(37334)), CStr(Owner)}))) Then
                        Audio.NativeBridge.DrawLabel(GetNativeValue(37358), CStr(Title), False, Localization.StringTable.GetText(3370), True, 0.3, 0, 80)
                    End If
                    Return IsLocked
                End If
            End If
            If IsActive Then
                If IsKeyPressed(_helpKey) Then
                    IsEnabledFlag = False
                    Dim saved As Boolean = False
                    If Save() Then
                        saved = True
                    End If
                    If saved Then
                        WaitFrames(1000)
                        Audio.NativeBridge.DrawLabel(GetNativeValue(37566), CStr(Title), False, Localization.StringTable.GetText(3370), True, 0.3, 0, 80)
                    End If
                    Return IsLocked
                End If
            End If
            ' Back hides the panel without ending the lock. IsExpanded stops the next due minute
            ' from locking again. IsDirty stays set during an abort countdown so the countdown
            ' stays visible.
            If IsKeyPressed(Keys.Back) Then
                IsExpanded = True
                IsEnabledFlag = False
                If Not Aborted Then
                    IsDirty = False
                End If
            End If
            Return IsLocked
        End Function

        ''' <summary>
        ''' Joins ComposeLabel with a stored text. Any exception from either part gives an empty
        ''' string instead.
        ''' </summary>
        Private Function LoadPlayerName() As String
            Try
                LoadPlayerName = CStr(JoinTwo(ComposeLabel(), GetNativeValue(30578)))
            Catch ex As Exception
                LoadPlayerName = ""
            End Try
        End Function

        ''' <summary>
        ''' Returns the stored status text, or an empty string if reading it throws.
        ''' </summary>
        Private Function ReadStatusText() As String
            Try
                ReadStatusText = CStr(GetNativeValue(39424))
            Catch ex As Exception
                ReadStatusText = ""
            End Try
        End Function

        ''' <summary>
        ''' Loads the panel state. The licence state is the result HandleInput last accepted, kept in
        ''' PreviousValue: only an accepted result sets MinScale to zero, which turns the panel off.
        ''' Otherwise MinScale stays non-zero and the timed lock fires every Index minutes of
        ''' process time. No setting file is read here. The panel is headed with the script's name.
        ''' </summary>
        Private Sub LoadSettings(ByVal reload As Boolean)
            ' The reload parameter is not read, so both call shapes behave the same.
            Title = Audio.NativeBridge.GetScriptName()
            Index = 15
            If IsKeyAccepted() Then
                MinScale = 0
            ElseIf MinScale = 0 Then
                MinScale = 1
            End If
        End Sub

        ''' <summary>
        ''' True when PreviousValue holds one of the results for which HandleInput returns True.
        ''' </summary>
        Private Function IsKeyAccepted() As Boolean
            ' Checks the five accepted results in order and stops at the first match. If
            ' PreviousValue matches none of them, the result is False.
            For Each id As Integer In New Integer() {41808, 43432, 43534, 43648, 43754}
                If CompareText(PreviousValue, GetNativeValue(id), False) = 0 Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' The confirm key: the licence check with the server. LoadSettings reads its result.
        ''' </summary>
        Private Function ApplyAndVerify() As Boolean
            Return HandleInput()
        End Function

        ''' <summary>
        ''' The page X opens; AutoRepeat picks the second address, as in ComposeLabel.
        ''' </summary>
        Private Function ResolveSetting() As String
            If AutoRepeat Then
                Return GetAlternateText()
            Else
                Return GetSourceUrl()
            End If
        End Function

        Private Function ReadTextOrEmpty() As String
            Return ReadStatusText()
        End Function

        ''' <summary>
        ''' The text for the confirm key, which RunTutorial binds to ApplyAndVerify, despite the
        ''' function's name.
        ''' </summary>
        Private Function GetCloseKeyText() As String
            Return _confirmKey.ToString()
        End Function

        ''' <summary>
        ''' The text for the cancel key, which runs Execute in RunTutorial.
        ''' </summary>
        Private Function GetNewKeyText() As String
            Return _cancelKey.ToString()
        End Function

        ''' <summary>
        ''' The text for the menu key, which runs TryInitialize when HasDuration is set.
        ''' </summary>
        Private Function GetPrintKeyText() As String
            Return _menuKey.ToString()
        End Function

        ''' <summary>
        ''' The text for Key4, which opens the composed launch target when IsRunning is set.
        ''' </summary>
        Private Function GetHelpKeyText() As String
            Return Key4.ToString()
        End Function

        ''' <summary>
        ''' The text for _helpKey, which runs Save (the server switch) when IsActive is set.
        ''' </summary>
        Private Function GetUndoKeyText() As String
            Return _helpKey.ToString()
        End Function

        ''' <summary>
        ''' The menu key: asks for a code and sends it (ShowStatus). True when the server accepted it.
        ''' </summary>
        Private Function TryInitialize() As Boolean
            ShowStatus()
            ' Both sides are converted with CStr before comparing, so a Content that is not text
            ' is compared as its string form.
            Return CStr(Content) = CStr(GetNativeValue(40458))
        End Function

        ''' <summary>
        ''' The help key: switches to the other server address and saves the choice.
        ''' </summary>
        Private Function Save() As Boolean
            Return ToggleActive()
        End Function

    End Class


End Class
End Namespace
