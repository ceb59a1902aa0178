Imports System.Net

Namespace Scripts2
    Partial Public Class ScriptHost
        Partial Public Class ActionSettings

            Private Sub Execute()
                Dim headers As WebHeaderCollection
                Dim text As String

                ShowSubtitleText(CStr(ReadSettingOrEmpty()))
                ForwardEas(New App.Ini.IniFile(GetBasePath(), ""), ReadHeader2(), GetDefaultText(), False)
                headers = New WebHeaderCollection()
                CallByName(headers, CStr(GetNativeValue(40448)), CallType.Method, ReadStringValue(), ReadObjectValue())
                DownloadString(DirectCast(ToText(AddValues(LoadPlayerName(), ReadValueWithFlag())), String), headers, True)
                WaitForContent()
                text = DirectCast(Content, String)
                Try
                    If StartsWithText(text, Localization.StringTable.GetText(40458)) Then
                        If TryLaunch(DirectCast(ToText(GetOptionalValue()), String)) Then
                            GTA.Script.Wait(1000)
                            IsReadOnly = True
                        End If
                    Else
                        Throw New Exception()
                    End If
                Catch ex As Exception
                    If StartsWithText(GetErrorMessage(ex), ToText(GetSetting())) Then
                        Audio.NativeBridge.DrawLabel(ToText(ConcatObjects(GetConfigValue(), ex.Message)), DirectCast(Title, String), False, DirectCast(GetNativeValue(3370), String), True, 0.3, 0, 80)
                    Else
                        Audio.NativeBridge.DrawLabel(CStr(GetVersion()), DirectCast(Title, String), False, DirectCast(GetNativeValue(3370), String), True, 0.3, 0, 80)
                    End If
                End Try
            End Sub

            Private Function GetOptionalValue() As Object
                Try
                    Return GetNativeValue(40466)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function GetSetting() As Object
                Try
                    Return Localization.StringTable.GetText(40568)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function GetConfigValue() As Object
                Try
                    Return GetNativeValue(40582)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function GetVersion() As Object
                Try
                    Return Localization.StringTable.GetText(40630)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function GetFallbackValue() As Object
                Try
                    Return GetNativeValue(40714)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function GetLastError() As Object
                Try
                    Return GetNativeValue(40890)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Sub ProcessDownload()
                Dim headers As WebHeaderCollection
                Dim text As String
                Dim query As String

                headers = New WebHeaderCollection()
                LateCallMember(headers, Nothing, GetNativeValue(40448), New Object() {ReadStringValue(), ReadObjectValue()}, Nothing, Nothing, Nothing, True)
                query = ""
                If DirectCast(Heading, String) <> "" Then
                    query = DirectCast(JoinTwo(GetNativeValue(40962), Heading), String)
                End If
                If AutoRepeat Then
                    DownloadString(DirectCast(JoinThree(LoadPlayerName(), GetNativeValue(41000), query), String), headers, False)
                Else
                    DownloadString(DirectCast(JoinThree(LoadPlayerName(), Localization.StringTable.GetText(40978), query), String), headers, False)
                End If
                WaitForContent()
                text = DirectCast(Content, String)
                If StartsWithText(text, GetNativeValue(40458)) Then
                    IsReadOnly = False
                    _startSecond = CInt(GetProcessorTime(CurrentProcessHandle()).TotalSeconds)
                    Aborted = True
                    Finished = True
                Else
                    If text.StartsWith(DirectCast(GetNativeValue(41022), String)) Then
                        Audio.NativeBridge.DrawLabel(CStr(GetFallbackValue()), DirectCast(Title, String), False, DirectCast(GetNativeValue(3370), String), True, 0.3, 0, 80)
                    Else
                        Audio.NativeBridge.DrawLabel(ToText(GetLastError()), DirectCast(Title, String), False, DirectCast(GetNativeValue(3370), String), True, 0.3, 0, 80)
                    End If
                    IsReadOnly = False
                End If
            End Sub

            ''' <summary>
            ''' The text a request starts from; it stays in Content when no answer comes.
            ''' </summary>
            Private Function ReadPrefixText() As String
                Try
                    Return DirectCast(GetNativeValue(30764), String)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            ''' <summary>
            ''' A settings-file key. Its hidden string is not in the first commit, so it is empty.
            ''' </summary>
            Private Function ReadHeader2() As String
                Return ""
            End Function

            Private Function GetResourceText() As String
                Try
                    Return DirectCast(GetNativeValue(41038), String)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function ReadCurrentText() As String
                Try
                    Return ReadPrefixText()
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function GetSourceUrl() As String
                Try
                    Return Localization.StringTable.GetText(41166)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function GetAlternateText() As String
                Try
                    Return Localization.StringTable.GetText(41194)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Sub DownloadString(url As String, headers As WebHeaderCollection, reload As Boolean)
                Dim webClient As WebClient

                Content = ReadCurrentText()
                DownloadComplete = False
                ForceReload = reload
                webClient = New WebClient()
                If DirectCast(Footer, String) <> "" Then
                    If ProxyPort <> 0 Then
                        SetWebProxy(webClient, New WebProxy(DirectCast(Footer, String), ProxyPort))
                    End If
                End If
                AddDownloadCompletedHandler(webClient, New DownloadStringCompletedEventHandler(AddressOf OnDownloadCompleted))
                webClient.Headers = headers
                DownloadTextAsync(webClient, New Uri(url))
            End Sub

            Private Sub OnDownloadCompleted(sender As Object, e As DownloadStringCompletedEventArgs)
                Dim result As String

                If Not IsCancelled2(e) Then
                    If GetAsyncError(e) Is Nothing Then
                        result = e.Result
                        DownloadComplete = True
                        Content = result
                    End If
                End If
            End Sub

            Private Function GetTargetName() As String
                Try
                    Return DirectCast(GetNativeValue(41218), String)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Sub SendReport()
                ForwardEas(New App.Ini.IniFile(GetBasePath(), ""), GetTargetName(), GetDefaultText(), AutoRepeat)
            End Sub

            Private Function WaitForContent() As String
                Dim start As DateTime
                Dim current As DateTime
                Dim elapsed As TimeSpan

                start = GetNow()
                Do While Not DownloadComplete
                    If AutoRepeat Then
                        current = GetNow()
                        elapsed = current.Subtract(start)
                        If elapsed.TotalMilliseconds >= MaxIntervalMs Then
                            Exit Do
                        End If
                    Else
                        current = GetNow()
                        elapsed = current.Subtract(start)
                        If elapsed.TotalMilliseconds >= MaxWidth Then
                            Exit Do
                        End If
                    End If
                    WaitFrames(5)
                Loop
                If Not DownloadComplete Then
                    If ForceReload Then
                        AutoRepeat = Not AutoRepeat
                        SendReport()
                    End If
                End If
                DownloadComplete = False
                Return DirectCast(Content, String)
            End Function

            Public Function ToggleActive() As Boolean
                AutoRepeat = Not AutoRepeat
                SendReport()
                Return AutoRepeat
            End Function

            Private Function GetStatusText() As Object
                Try
                    Return GetNativeValue(41248)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function GetRemoteName() As Object
                Try
                    Return GetNativeValue(41270)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function GetFileName() As Object
                Try
                    Return GetNativeValue(41280)
                Catch ex As Exception
                    Return ""
                End Try
            End Function
        End Class
    End Class
End Namespace
