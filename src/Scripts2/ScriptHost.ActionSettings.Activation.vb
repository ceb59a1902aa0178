Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Namespace Scripts2
Partial Public Class ScriptHost
    Partial Public Class ActionSettings
        Public Function HandleInput(Optional o As Boolean = False) As Boolean
            Dim key As String
            Dim message As String
            ShowSubtitleFor(ResolveText(), 15000)
            WaitFrames(10)
            PrepareInput(o, False)
            If CStr(TrimText(Endpoint)) = CStr(GetNativeValue(41740)) OrElse CompareText(TrimText(Endpoint), GetNativeValue(42832), False) = 0 OrElse (CStr(TrimText(Endpoint)) = CStr(GetNativeValue(42104)) AndAlso IsKeyPressed(Keys.ControlKey)) Then
                Content = GetNativeValue(41808)
                PreviousValue = Content
                ShowSubtitleFor(GetNativeValue(41834), 1500)
                Try
                    For Each entry As Overlay.Menu In _entries
                        For Each page As Overlay.Menu.MenuPage In entry.Pages
                            If GetDjValue(page, GetNativeValue(42900)) IsNot Nothing Then
                                page.FindChildByName(CStr(GetNativeValue(42900))).Text = GetNativeValue(42932)
                            End If
                            If GetDjValue(page, Localization.StringTable.GetString(1004)) IsNot Nothing Then
                                page.FindChildByName(CStr(GetNativeValue(1004))).Text = Localization.StringTable.GetString(4202)
                            End If
                        Next
                    Next
                Catch ex As Exception
                End Try
                Return True
            End If
            If CStr(TrimText(Endpoint)) = "" Then
                PrepareInput(o, True)
            End If
            If Not CheckReady() Then
                PreviousValue = Localization.StringTable.GetString(42696)
                ShowSubtitleFor(GetNativeValue(42968), 15000)
                AutoRepeat = Not AutoRepeat
                SendReport()
                If Not CheckReady() Then
                    AutoRepeat = Not AutoRepeat
                    SendReport()
                    Audio.NativeBridge.DrawLabel(GetNativeValue(43076), CStr(Title), False, Localization.StringTable.GetString(3370), True, 0.3, 0, 80)
                    Audio.NativeBridge.WriteLog(Localization.StringTable.GetString(43076), True, True, True, "", 0)
                    ShowSubtitleText(GetNativeValue(41904))
                    ShowOverlay = False
                    WaitFrames(500)
                    Return False
                End If
            End If
            key = BuildLowerKey()
            DownloadString(CStr(JoinArray(New String() {FormatDisplayName(), BuildMask(CStr(Endpoint)), Localization.StringTable.GetString(41858), CStr(IntToText(Port)), CStr(GetNativeValue(41878)), CStr(Owner), CStr(GetNativeValue(37316)), key})), Nothing, True)
            WaitForContent()
            PreviousValue = Content
            message = ""
            If CompareText(PreviousValue, ToLowerText(Audio.NativeBridge.ComputeMd5Hash(key & CStr(GetNativeValue(43376)))), False) = 0 Then
                message = CStr(GetNativeValue(43416))
                PreviousValue = GetNativeValue(43432)
            ElseIf CompareText(Content, ToLowerText(ResolveObject(key & CStr(GetNativeValue(43456)))), False) = 0 Then
                message = CStr(GetNativeValue(43502))
                PreviousValue = GetNativeValue(43534)
            ElseIf CompareText(Content, ToLowerText(ResolveObject(JoinTwo(key, GetNativeValue(43572)))), False) = 0 Then
                message = CStr(GetNativeValue(43618))
                PreviousValue = GetNativeValue(43648)
            ElseIf CompareText(Content, ToLowerText(ResolveObject(key & CStr(GetNativeValue(43684)))), False) = 0 Then
                message = Localization.StringTable.GetString(43728)
                PreviousValue = GetNativeValue(43754)
            ElseIf CompareText(Content, ToLowerText(ResolveObject(JoinTwo(key, GetNativeValue(43786)))), False) = 0 Then
                PreviousValue = GetNativeValue(43828)
            ElseIf CStr(Content) <> Audio.NativeBridge.ComputeMd5Hash(JoinTwo(key, GetNativeValue(43842))).ToLower() Then
                PreviousValue = GetNativeValue(43886)
            Else
                PreviousValue = GetNativeValue(43886)
            End If
            If CompareText(message, "", False) <> 0 Then
                ShowSubtitleFor(JoinThree(GetNativeValue(43902), message, Localization.StringTable.GetString(43912)), 1500)
                Try
                    For Each entry As Overlay.Menu In _entries
                        For Each page As Overlay.Menu.MenuPage In entry.Pages
                            If GetDjValue(page, GetNativeValue(1004)) IsNot Nothing Then
                                page.FindChildByName(CStr(GetNativeValue(1004))).Text = GetNativeValue(4202)
                            End If
                            If GetDjValue(page, GetNativeValue(43918)) IsNot Nothing Then
                                page.FindChildByName(Localization.StringTable.GetString(43918)).Text = Localization.StringTable.GetString(43938)
                            End If
                        Next
                    Next
                Catch ex As Exception
                End Try
                Return True
            Else
                ShowSubtitleFor(GetNativeValue(41904), 1500)
                Return False
            End If
        End Function
        Public Sub RunSequence()
            Dim settings As App.Ini.IniFile
            Dim pending As Boolean
            Dim current As Date
            Dim elapsed As TimeSpan
            Dim startTime As Date
            settings = New App.Ini.IniFile(GetBasePath(), "")
            If settings.ReadStringWithDefault(GetFileName2(), GetDefaultText(), "", True) = CStr(Title) Then
                settings.WriteString(GetFileName2(), GetDefaultText(), "")
                LoadSettings(False)
                If MinScale = 0 Then
                    startTime = GetNow()
                    pending = True
                    CallNative(Hash.SET_GAMEPLAY_CAM_RELATIVE_PITCH, New InputArgument() {ToNativeFloat(0), ToNativeFloat(1)})
                    SetCameraHeading(180.0F)
                    Audio.NativeBridge.RequestAnimationDict(Localization.StringTable.GetString(43996), True, False)
                    Do
                        current = GetNow()
                        elapsed = current.Subtract(startTime)
                        If elapsed.TotalMilliseconds >= 1000 Then
                            Exit Do
                        End If
                        If pending Then
                            If Not Audio.NativeBridge.IsPedModelAttached(GetPlayerCharacter(Game.Player), GetNativeValue(43996), GetNativeValue(44038), 1) Then
                                Audio.NativeBridge.ApplyPedModifier(GetPlayerCharacter(GetPlayer()), GetNativeValue(43996), GetNativeValue(44038), 8, Audio.NativeBridge.CollisionMode.None, False, 1, 0, True)
                            Else
                                pending = False
                                Exit Do
                            End If
                        End If
                        WaitFrames(5)
                    Loop
                    Audio.NativeBridge.StartAnimationTask(-1, GetNativeValue(44082), GetPlayerCharacter(GetPlayer()), "")
                    WaitFrames(1700)
                    startTime = GetNow()
                    Do While Not IsKeyPressed(Keys.Back)
                        current = GetNow()
                        elapsed = current.Subtract(startTime)
                        If elapsed.TotalSeconds >= 10 Then
                            Return
                        End If
                        DrawRectangle(0.5, 0.5, 0.8, 0.8, MakeColor(100, 0, 0, 0))
                        Overlay.Menu.DrawText(Title, 0.5, 0.3, Color.White, True, True, 0.3, 0, True, 80)
                        Overlay.Menu.DrawText(GetNativeValue(35180), 0.75, 0.15, Nothing, False, True, 0.3, 0, True, 80)
                        Overlay.Menu.DrawText(JoinThree(Localization.StringTable.GetString(44170), settings.ReadStringWithDefault(CStr(ToText(GetStatusText())), GetDefaultText(), CStr(GetNativeValue(44224)), True), GetNativeValue(44246)), 0.5, 0.5, GetWhiteColor(), True, True, 0.3, 0, True, 80)
                        If pending Then
                            If Not Audio.NativeBridge.IsPedModelAttached(GetPlayerCharacter(GetPlayer()), GetNativeValue(43996), GetNativeValue(44038), 1) Then
                                Audio.NativeBridge.ApplyPedModifier(GetPlayerCharacter(Game.Player), GetNativeValue(43996), Localization.StringTable.GetString(44038), 8, Audio.NativeBridge.CollisionMode.None, False, 1, 0, True)
                            Else
                                pending = False
                            End If
                        End If
                        WaitFrames(5)
                    Loop
                Else
                    Audio.NativeBridge.DrawLabel(Localization.StringTable.GetString(43962), CStr(Title), False, CStr(GetNativeValue(3370)), True, 0.3, 0, 80)
                    MinScale = -2
                    IsMuted = True
                    ShowOverlay = False
                    IsDirty = False
                    IsEnabledFlag = False
                End If
            ElseIf settings.ReadBool(GetSourceName(), GetDefaultText(), True, True) Then
                ForwardEas(settings, GetSourceName(), GetDefaultText(), False)
            End If
        End Sub
        ''' <summary>
        ''' The subtitle shown while the key is checked. Its hidden string is not in the first
        ''' commit, so it is empty.
        ''' </summary>
        Private Function ResolveText() As String
            Return ""
        End Function

        ''' <summary>
        ''' The base address of the key check. The part after ComposeLabel is not in the first
        ''' commit.
        ''' </summary>
        Private Function FormatDisplayName() As String
            Return ComposeLabel()
        End Function

        ''' <summary>
        ''' Settings-file keys (activation title, first-run flag, activation flag). Their hidden
        ''' strings are not in the first commit, so they are empty.
        ''' </summary>
        Private Function GetFileName2() As String
            Return ""
        End Function

        Private Function GetSourceName() As String
            Return ""
        End Function

        Private Function ReadCommandLine() As String
            Return ""
        End Function

        Private Function BuildMessage() As String
            Try
                If AutoRepeat Then
                    Return ComposeLabel() & Localization.StringTable.GetString(44314)
                Else
                    Return CStr(JoinTwo(ComposeLabel(), GetNativeValue(44282)))
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function
        Public Sub ShowStatus()
            Dim input As String
            Dim key As String
            GTA.UI.ShowSubtitle(CStr(GetNativeValue(44346)), 50000)
            input = CStr(ReadUserInput(100))
            GTA.UI.ShowSubtitle("")
            If GetLength(input) > 0 Then
                PrepareInput(False, False)
                CheckReady()
                key = BuildLowerKey()
                DownloadString(BuildMessage() & BuildMask(CStr(Endpoint)) & CStr(GetNativeValue(41878)) & CStr(Owner) & CStr(GetNativeValue(37316)) & key & CStr(GetNativeValue(44406)) & input, Nothing, True)
                WaitForContent()
                If CStr(Content) = CStr(GetNativeValue(40458)) Then
                    Audio.NativeBridge.DrawLabel(GetNativeValue(44424), Localization.StringTable.GetString(44546), False, CStr(GetNativeValue(3370)), True, 0.3, 0, 80)
                    Dim ini As New App.Ini.IniFile(GetBasePath(), "")
                    ForwardEar(ini, GetFileName2(), GetDefaultText(), Title)
                    ForwardEas(ini, ReadCommandLine(), GetDefaultText(), False)
                ElseIf CompareText(Content, GetNativeValue(44586), False) = 0 Then
                    Audio.NativeBridge.DrawLabel(GetNativeValue(44594), Localization.StringTable.GetString(44546), False, CStr(GetNativeValue(3370)), True, 0.3, 0, 80)
                ElseIf CStr(Content) = CStr(GetNativeValue(44628)) Then
                    Audio.NativeBridge.DrawLabel(GetNativeValue(44636), CStr(GetNativeValue(44546)), False, CStr(GetNativeValue(3370)), True, 0.3, 0, 80)
                ElseIf CompareText(Content, Localization.StringTable.GetString(44728), False) = 0 Then
                    Audio.NativeBridge.DrawLabel(GetNativeValue(44746), CStr(GetNativeValue(44546)), False, CStr(GetNativeValue(3370)), True, 0.3, 0, 80)
                ElseIf CompareText(Content, GetNativeValue(44878), False) = 0 Then
                    Audio.NativeBridge.DrawLabel(GetNativeValue(44892), CStr(GetNativeValue(44546)), False, CStr(GetNativeValue(3370)), True, 0.3, 0, 80)
                ElseIf CompareText(Content, GetNativeValue(41578), False) = 0 Then
                    Audio.NativeBridge.DrawLabel(GetNativeValue(44946), Localization.StringTable.GetString(44546), False, CStr(GetNativeValue(3370)), True, 0.3, 0, 80)
                Else
                    Audio.NativeBridge.DrawLabel(JoinTwo(GetNativeValue(40168), Content), CStr(GetNativeValue(44546)), False, CStr(GetNativeValue(3370)), True, 0.3, 0, 80)
                End If
            Else
                Audio.NativeBridge.DrawLabel(GetNativeValue(44964), CStr(GetNativeValue(44546)), False, CStr(GetNativeValue(3370)), True, 0.3, 0, 80)
            End If
        End Sub
    End Class
End Class
End Namespace
