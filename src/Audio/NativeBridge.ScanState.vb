' Turns input into edits of a menu's stored numeric fields (MinX, Heading, Altitude, EndX, EndY,
' Damage and the step size Distance) and hands them out as two Vector3 values. ProcessInput runs
' once per call: it exits early unless the Target menu's selection is saved, handles at most one
' frontend control through an ElseIf chain, then applies left/right stepping and a Ctrl+S
' shortcut. Each handler picks which field to change by matching the selected item's label against
' localized strings, and writes the new value back into that item's Detail text. Arm starts a 200
' ms quiet window, and when it passes, the end of ProcessInput sends all seven values through
' ShowNotification once. GetStartVector and GetEndVector read the same fields.
Imports GTA.Math
Imports Overlay
Imports App.Ini
Imports Localization

Imports sc = System.Windows.Forms

Namespace Audio
Partial Public Class NativeBridge
    Partial Public Class ScanState

        ''' <summary>
        ''' Reads input for the current call and updates fields, item Detail text and the
        ''' IsActive/LastUpdate pair that controls the delayed notifications.
        ''' </summary>
        Public Sub ProcessInput()

            Dim CurrentSpeed As Double
            Dim Multi As Short
            Dim LastTimeCheck As DateTime
            Dim TimeElapsed As TimeSpan

            ' How long IsActive must go without a new Arm before the values are sent; the check
            ' further down uses strictly greater than.
            Const TimeCheckRate_TotalMilliseconds As Double = 200

            ' Runs on every call, before the saved-selection check, so it happens even when the
            ' method returns early.
            EndContext(Target)

            ' While the selection is not saved, only the X plus Y key pair is checked. Stepping,
            ' shortcuts and the pending-notification flush are all skipped until the selection is
            ' saved.
            If Not DirectCast(Target, Menu).IsSelectionSaved Then
                If IsKeyPressed(sc.Keys.X) AndAlso NativeBridge.IsKeyDown(sc.Keys.Y) Then
                    ResetContext(Target)
                End If
                Return
            End If

            ' ElseIf chain, so only the first control in this order that ShowOverlay reports is
            ' handled in a call.
            If NativeBridge.ShowOverlay(ControlId.FrontendUp, False) Then
                FindKeyBinding(Target, sc.Keys.Up)

            ElseIf NativeBridge.ShowOverlay(ControlId.FrontendDown, False) Then
                FindKeyBinding(Target, sc.Keys.Down)

            ElseIf NativeBridge.ShowOverlay(ControlId.FrontendDelete, False) Then
                ' Delete sets the matched field to zero. This branch does not call Arm, so a reset
                ' alone does not schedule the delayed notifications.
                If CompareText(DirectCast(Target, Menu).GetSelectedItem().Label, Lookup(32464), False) = 0 Then
                    MinX = 0
                    DirectCast(Target, Menu).GetSelectedItem().Detail = FormatNumber(MinX)
                ElseIf CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, StringTable.GetString(32500), False) = 0 Then
                    Heading = 0
                    DirectCast(Target, Menu).GetSelectedItem().Detail = CStr(Heading)
                ElseIf CompareText(DirectCast(Target, Menu).GetSelectedItem().Label, StringTable.GetString(32516), False) = 0 Then
                    Altitude = 0
                    DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = CStr(Altitude)
                ElseIf CStr(DirectCast(GetContextValue(Target), Menu.MenuItem).Label) = CStr(Lookup(32532)) Then
                    EndX = 0
                    DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(EndX)
                ElseIf CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, StringTable.GetString(32548), False) = 0 Then
                    EndY = 0
                    DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(EndY)
                ElseIf CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, StringTable.GetString(32564), False) = 0 Then
                    Damage = 0
                    DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(Damage)
                End If

            ElseIf NativeBridge.ShowOverlay(ControlId.PhoneCameraSelfie, False) Then
                ' Sprint is checked first, so it wins when both modifiers are held. With Sprint,
                ' MinX 5 becomes 15; with Duck it becomes -5. With neither, Multi stays 0 and
                ' nothing changes.
                Multi = 0
                If IsHotkeyActive(ControlId.Sprint) Then
                    Multi = 1
                ElseIf IsHotkeyActive(ControlId.Duck) Then
                    Multi = -1
                End If

                If Multi <> 0 Then
                    If CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, Lookup(32464), False) = 0 Then
                        MinX += 10 * Multi
                        DirectCast(Target, Menu).GetSelectedItem().Detail = FormatNumber(MinX)
                    ElseIf CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, Lookup(32500), False) = 0 Then
                        Heading += 10 * Multi
                        DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = CStr(Heading)
                    ElseIf CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, StringTable.GetString(32516), False) = 0 Then
                        Altitude += 10 * Multi
                        DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(Altitude)
                    ElseIf CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, StringTable.GetString(32532), False) = 0 Then
                        EndX += 10 * Multi
                        DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(EndX)
                    ElseIf CStr(DirectCast(GetContextValue(Target), Menu.MenuItem).Label) = CStr(Lookup(32548)) Then
                        EndY += 10 * Multi
                        DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(EndY)
                    ElseIf CompareText(DirectCast(Target, Menu).GetSelectedItem().Label, Lookup(32564), False) = 0 Then
                        Damage += 10 * Multi
                        DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(Damage)
                    End If

                    ' Called only when a modifier gave a non-zero Multi, even if no label matched.
                    ' Each call restarts the 200 ms window.
                    Arm()
                End If

            ElseIf NativeBridge.ShowOverlay(ControlId.FrontendAccept, False) Then
                ' Forwards Return to the menu before the label checks, so the selected item's own
                ' handling runs first.
                FindKeyBinding(Target, sc.Keys.Return)

                If CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, Lookup(32686), False) = 0 Then
                    ' ReadDecimalInput gets the current value, a localized prompt and the
                    ' formatted current value as default text. The result replaces the field.
                    ' Distance alone also triggers an immediate notification, because it is the
                    ' step used by left/right below.
                    Distance = DirectCast(Target, Menu).ReadDecimalInput(Distance, CStr(Lookup(32840)), CStr(FormatNumber(Distance)), 10)
                    DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = CStr(Distance)
                    ShowNotification(TargetEntity, Lookup(32580), Lookup(32480), FormatNumber(Distance))
                ElseIf CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, Lookup(32464), False) = 0 Then
                    MinX = DirectCast(Target, Menu).ReadDecimalInput(MinX, CStr(Lookup(32882)), CStr(FormatNumber(MinX)), 10)
                    DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(MinX)
                ElseIf CompareText(DirectCast(Target, Menu).GetSelectedItem().Label, Lookup(32500), False) = 0 Then
                    Heading = DirectCast(Target, Menu).ReadDecimalInput(Heading, CStr(Lookup(32928)), CStr(FormatNumber(Heading)), 10)
                    DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(Heading)
                ElseIf CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, StringTable.GetString(32516), False) = 0 Then
                    Altitude = DirectCast(Target, Menu).ReadDecimalInput(Altitude, CStr(Lookup(32974)), CStr(FormatNumber(Altitude)), 10)
                    DirectCast(Target, Menu).GetSelectedItem().Detail = FormatNumber(Altitude)
                ElseIf CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, StringTable.GetString(32532), False) = 0 Then
                    EndX = DirectCast(Target, Menu).ReadDecimalInput(EndX, StringTable.GetString(33020), CStr(FormatNumber(EndX)), 10)
                    DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(EndX)
                ElseIf CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, StringTable.GetString(32548), False) = 0 Then
                    EndY = DirectCast(Target, Menu).ReadDecimalInput(EndY, StringTable.GetString(33066), CStr(FormatNumber(EndY)), 10)
                    DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = CStr(EndY)
                ElseIf CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, Lookup(32564), False) = 0 Then
                    Damage = DirectCast(Target, Menu).ReadDecimalInput(Damage, CStr(Lookup(33112)), CStr(FormatNumber(Damage)), 10)
                    DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(Damage)
                ElseIf CStr(DirectCast(GetContextValue(Target), Menu.MenuItem).Label) = StringTable.GetString(32714) Then
                    ' DirectCast throws InvalidCastException if TargetEntity is not an IniFile;
                    ' the Ctrl+S shortcut below casts the same way.
                    ShowReport(DirectCast(TargetEntity, IniFile))
                ElseIf CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, Lookup(1542), False) = 0 Then
                    ClearContext(Target)
                ElseIf CompareText(DirectCast(Target, Menu).GetSelectedItem().Label, Lookup(32774), False) = 0 Then
                    ' The reset entry puts start values at 0 and end values at 1. After it,
                    ' GetStartVector returns (0, 0, 0) and GetEndVector returns (1, 1, 1).
                    MinX = 0
                    Heading = 0
                    Altitude = 0
                    EndX = 1
                    EndY = 1
                    Damage = 1
                    ' The selected item here is the reset entry itself, so each field's item is
                    ' found on the current page by its label to refresh its Detail.
                    DirectCast(LookupOption(DirectCast(Target, Menu)._currentPage, Lookup(32464)), Menu.MenuItem).Detail = FormatNumber(MinX)
                    DirectCast(LookupOption(DirectCast(Target, Menu)._currentPage, StringTable.GetString(32500)), Menu.MenuItem).Detail = FormatNumber(Heading)
                    DirectCast(DirectCast(Target, Menu)._currentPage, Menu.MenuPage).FindChildByName(CStr(Lookup(32516))).Detail = FormatNumber(Altitude)
                    DirectCast(LookupOption(DirectCast(Target, Menu)._currentPage, Lookup(32532)), Menu.MenuItem).Detail = FormatNumber(EndX)
                    DirectCast(LookupOption(DirectCast(Target, Menu)._currentPage, Lookup(32548)), Menu.MenuItem).Detail = CStr(EndY)
                    DirectCast(LookupOption(DirectCast(Target, Menu)._currentPage, StringTable.GetString(32564)), Menu.MenuItem).Detail = CStr(Damage)
                End If

                ' Runs for every Accept, matched or not, so any Accept schedules a fresh
                ' notification burst.
                Arm()

            ElseIf NativeBridge.ShowOverlay(ControlId.FrontendCancel, False) Then
                FindKeyBinding(Target, sc.Keys.Back)
            End If

            ' Stepping is checked on every call, apart from the ElseIf chain, so it can run in the
            ' same call as one of those controls.
            CurrentSpeed = 0
            If IsHotkeyActive(ControlId.FrontendLeft) Then
                CurrentSpeed = Distance * -1
            ElseIf NativeBridge.IsOverlayVisible(ControlId.FrontendRight) Then
                CurrentSpeed = Distance
            End If

            ' Scaling example: with Distance 2 and FrontendLeft held, CurrentSpeed is -2. Sprint
            ' makes it -10, Duck makes it -0.2, and Sprint takes priority.
            If CurrentSpeed <> 0 Then
                If NativeBridge.IsOverlayVisible(ControlId.Sprint) Then
                    CurrentSpeed *= 5
                ElseIf IsHotkeyActive(ControlId.Duck) Then
                    CurrentSpeed *= 0.1
                End If

                ' Fields change only when the selected label contains this localized text. The
                ' exact-label match inside then picks the field.
                If ContainsText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, Lookup(33158)) Then
                    If CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, StringTable.GetString(32464), False) = 0 Then
                        MinX += CurrentSpeed
                        DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(MinX)
                    ElseIf CompareText(DirectCast(GetContextValue(Target), Menu.MenuItem).Label, StringTable.GetString(32500), False) = 0 Then
                        Heading += CurrentSpeed
                        DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(Heading)
                    ElseIf CompareText(DirectCast(Target, Menu).GetSelectedItem().Label, Lookup(32516), False) = 0 Then
                        Altitude += CurrentSpeed
                        DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(Altitude)
                    ElseIf CStr(DirectCast(GetContextValue(Target), Menu.MenuItem).Label) = CStr(Lookup(32532)) Then
                        EndX += CurrentSpeed
                        DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(EndX)
                    ElseIf CompareText(DirectCast(Target, Menu).GetSelectedItem().Label, Lookup(32548), False) = 0 Then
                        EndY += CurrentSpeed
                        DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(EndY)
                    ElseIf CompareText(DirectCast(Target, Menu).GetSelectedItem().Label, StringTable.GetString(32564), False) = 0 Then
                        Damage += CurrentSpeed
                        DirectCast(GetContextValue(Target), Menu.MenuItem).Detail = FormatNumber(Damage)
                    End If
                End If

                ' Reached whenever CurrentSpeed is non-zero, even if no field changed. Holding a
                ' direction re-arms on every call, which delays the notifications until release.
                Arm()
            End If

            ' Ctrl+S runs the same report as the Accept entry, whatever item is selected.
            If IsKeyPressed(sc.Keys.S) AndAlso IsKeyPressed(sc.Keys.ControlKey) Then
                ShowReport(DirectCast(TargetEntity, IniFile))
            End If

            ' Debounce: if Arm ran at t=0, a call at t=150 ms does nothing, and a call at t=250 ms
            ' sends the values. Clearing IsActive makes the burst fire once until the next Arm.
            If IsActive Then
                LastTimeCheck = CurrentTime()
                TimeElapsed = LastTimeCheck.Subtract(LastUpdate)
                If TimeElapsed.TotalMilliseconds > TimeCheckRate_TotalMilliseconds Then
                    IsActive = False
                    ShowNotification(TargetEntity, StringTable.GetString(32464), StringTable.GetString(32480), CStr(MinX))
                    ShowNotification(TargetEntity, StringTable.GetString(32500), Lookup(32480), FormatNumber(Heading))
                    ShowNotification(TargetEntity, Lookup(32516), Lookup(32480), CStr(Altitude))
                    ShowNotification(TargetEntity, Lookup(32532), StringTable.GetString(32480), FormatNumber(EndX))
                    ShowNotification(TargetEntity, Lookup(32548), Lookup(32480), FormatNumber(EndY))
                    ShowNotification(TargetEntity, Lookup(32564), StringTable.GetString(32480), FormatNumber(Damage))
                    ShowNotification(TargetEntity, Lookup(32580), Lookup(32480), CStr(Distance))
                End If
            End If

        End Sub

        ''' <summary>
        ''' Packs the three end values in X, Y, Z order, with Damage in Z.
        ''' </summary>
        Public Function GetEndVector() As Vector3
            Return New Vector3(EndX, EndY, Damage)
        End Function


        ''' <summary>
        ''' Packs MinX, Heading and Altitude as X, Y, Z.
        ''' </summary>
        Public Function GetStartVector() As Vector3
            Return New Vector3(MinX, Heading, Altitude)
        End Function


        ''' <summary>
        ''' Marks a change as pending and stamps its time. ProcessInput measures the 200 ms window
        ''' from LastUpdate.
        ''' </summary>
        Private Sub Arm()
            IsActive = True
            LastUpdate = CurrentTime()
        End Sub

    End Class
End Class
End Namespace
