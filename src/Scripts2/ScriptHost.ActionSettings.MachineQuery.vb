' Opens a URL with a browser path read from a settings file and runs asynchronous WMI queries
' whose results land in shared fields. TryLaunch reads the path, picks a default launch, a launch
' through that path, or an error, and reports failures on screen instead of throwing. StartQuery
' wires a ManagementOperationObserver so that OnObjectReady writes Endpoint or _lastUpdated and
' OnQueryCompleted clears the IsChecked and IsDefault flags. PrepareInput sets those flags before
' the query starts, and WaitForTimeout polls them, so the flags are the only link between caller
' and callbacks. Each small text reader turns any exception into an empty string.
Imports System.Management

Namespace Scripts2
    Partial Public Class ScriptHost

        Partial Public Class ActionSettings

            ''' <summary>
            ''' Any exception here, including a failed cast to String, gives an empty string, so
            ''' callers can build text without a guard.
            ''' </summary>
            Private Function ReadTextA() As String
                Try
                    Return DirectCast(GetNativeValue(38380), String)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            ''' <summary>
            ''' Joins two looked-up fragments, the settings key and the given path, in that order;
            ''' if any piece fails, the whole message becomes empty.
            ''' </summary>
            Private Function BuildErrorText(browserPath As String) As String
                Try
                    Return DirectCast(GetNativeValue(38392), String) & ReadValueOrEmpty() & DirectCast(GetNativeValue(38458), String) & browserPath
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function ReadSettingText() As String
                Try
                    Return DirectCast(GetNativeValue(38488), String)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function ReadResourceText() As String
                Try
                    Return Localization.StringTable.GetString(38594)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            ''' <summary>
            ''' Returns True only when the inner block finishes without an exception. Every failure
            ''' is shown as a drawn label and turned into False, so callers never see an exception.
            ''' </summary>
            Public Function TryLaunch(url As String) As Boolean
                Try
                    Try
                        Dim browserPath As String = New App.Ini.IniFile(GetBasePath(), "").ReadStringWithDefault(ReadValueOrEmpty(), GetDefaultText(), "", True)
                        ' The path is trimmed first, so a value of only spaces counts as unset.
                        ' For example "   " becomes "", compares equal (0), and the URL opens
                        ' through StartProcess.
                        If CompareText(browserPath.Trim(), "", False) = 0 Then
                            ShowSubtitleFor(ReadResourceText(), 10000)
                            StartProcess(url)
                        ElseIf FileExists(browserPath) Then
                            ShowSubtitleFor(ReadSettingText(), 10000)
                            Process.Start(browserPath, url)
                        Else
                            ' This is caught by the inner Catch just below, so the message is
                            ' wrapped once more with a prefix before it leaves.
                            Throw New Exception(BuildErrorText(browserPath))
                        End If
                    Catch ex As Exception
                        ' Clears the notice shown by either branch above, so it does not stay on
                        ' screen after a failure.
                        GTA.UI.ShowSubtitle("")
                        Throw New Exception(DirectCast(JoinTwo(Localization.StringTable.GetString(38660), GetErrorMessage(ex)), String))
                    End Try
                    Return True
                Catch ex As Exception
                    ' This is the end point for both the wrapped inner errors and any failure
                    ' while wrapping them. They are displayed here and not rethrown.
                    Audio.NativeBridge.DrawLabel(GetErrorMessage(ex), DirectCast(ToText(GetSetting()), String), False, Localization.StringTable.GetString(3370), True, 0.3, 0, 80)
                End Try
                Return False
            End Function

            Private Function ReadLabel() As String
                Try
                    Return DirectCast(GetNativeValue(38812), String)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            ''' <summary>
            ''' Runs once for each object the query returns. IsChecked is tested first, so while
            ''' both flags are set only Endpoint is written. With several objects, the last one
            ''' overwrites the earlier ones.
            ''' </summary>
            Private Sub OnObjectReady(sender As Object, e As ObjectReadyEventArgs)
                If IsChecked Then
                    Endpoint = GetManagementProperty(GetNewObject(e), ReadLabel()).ToString()
                ElseIf IsDefault Then
                    _lastUpdated = ManagementDateTimeConverter.ToDateTime(CStr(GetManagementProperty(GetNewObject(e), GetNativeValue(38838))))
                End If
            End Sub

            ''' <summary>
            ''' Clearing both flags is what lets the polling loops in WaitForTimeout end before
            ''' their time limit.
            ''' </summary>
            Private Sub OnQueryCompleted(sender As Object, e As CompletedEventArgs)
                IsChecked = False
                IsDefault = False
            End Sub

            ''' <summary>
            ''' The result comes back only through the two handlers attached here. They are attached
            ''' before GetWithObserver starts the operation.
            ''' </summary>
            Private Sub StartQuery(query As String)
                Dim searcher As New ManagementObjectSearcher(query)
                Dim observer As New ManagementOperationObserver()
                AddObjectReadyHandler(observer, New ObjectReadyEventHandler(AddressOf OnObjectReady))
                AddCompletedHandler(observer, New CompletedEventHandler(AddressOf OnQueryCompleted))
                GetWithObserver(searcher, observer)
            End Sub

            ''' <summary>
            ''' Both loops measure from the same start time, so together they wait about 5 s at
            ''' most, not 5 s each. For example, if IsChecked clears after 3 s, the second loop has
            ''' about 2 s left.
            ''' </summary>
            Private Sub WaitForTimeout()
                Dim start As Date
                Dim current As Date
                Dim elapsed As TimeSpan
                start = GetNow()
                Do While IsChecked
                    current = GetNow()
                    elapsed = current.Subtract(start)
                    If elapsed.TotalMilliseconds >= 5000.0 Then Exit Do
                    WaitFrames(5)
                Loop
                Do While IsDefault
                    current = GetNow()
                    elapsed = current.Subtract(start)
                    If elapsed.TotalMilliseconds >= 5000.0 Then Exit Do
                    WaitFrames(5)
                Loop
            End Sub

            Private Function ReadCaption() As String
                Try
                    Return DirectCast(GetNativeValue(38864), String)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function ReadHeader() As String
                Try
                    Return Localization.StringTable.GetString(38946)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            ''' <summary>
            ''' Fills Endpoint from the WMI query, or from the second query when alternative is
            ''' set; with readDate the date result is asked for too. Waits at most about 5 s. A
            ''' query that gives nothing leaves Endpoint empty, which HandleInput answers with the
            ''' second query; a query that cannot start (Mono has no WMI) ends at once, as completed.
            ''' </summary>
            Private Sub PrepareInput(ByVal readDate As Boolean, ByVal alternative As Boolean)
                ' Endpoint is reset first, so a query that finds nothing leaves it empty rather
                ' than holding the previous result.
                Endpoint = ""
                IsChecked = True
                ' IsDefault is True only when readDate is asked for; otherwise the date branch in
                ' OnObjectReady never runs.
                IsDefault = readDate
                Try
                    If alternative Then
                        StartQuery(ReadHeader())
                    Else
                        StartQuery(ReadCaption())
                    End If
                Catch ex As Exception
                    ' Passing Nothing works because the handler never reads its arguments; it only
                    ' clears the flags.
                    OnQueryCompleted(Nothing, Nothing)
                End Try
                WaitForTimeout()
            End Sub

            ''' <summary>
            ''' The settings file's path.
            ''' </summary>
            Private Function GetBasePath() As String
                Try
                    Return DirectCast(GetNativeValue(30414), String)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            ''' <summary>
            ''' The settings file's section.
            ''' </summary>
            Private Function GetDefaultText() As String
                Try
                    Return Localization.StringTable.GetString(30468)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            ''' <summary>
            ''' The key of the browser path in the settings file.
            ''' </summary>
            Private Function ReadValueOrEmpty() As String
                Try
                    Return DirectCast(GetNativeValue(30504), String)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            ''' <summary>
            ''' Returns whatever RunTutorial gives when called with all three arguments False.
            ''' </summary>
            Public Function GetSnapshot() As Object
                Return RunTutorial(False, False, False)
            End Function

        End Class

    End Class
End Namespace
