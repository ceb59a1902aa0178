' Drives an overlay menu through a report document and persists control bindings for its entries
' in an INI store. Run draws the menu each call while changes are pending, reacts to selection
' input and page-index changes, and stops every entry's tasks on shutdown. The shared helpers wrap
' casts of Object-typed menus and entries, so callers can work without the concrete types. An
' entry's Load polls input until a control is detected and stores it as Mode or Category,
' depending on the document's Enabled flag. Write2 and Update then write and read the binding, its
' display text and two flags under Section-derived sections and the entry's key.
Imports System.Windows.Forms
Imports App.Ini
Imports GTA.Math

Namespace Audio
    Partial Public Class NativeBridge
        Partial Public Class ReportDocument

            ''' <summary>
            ''' Shared slot for the active document. GetCurrent casts it with DirectCast, so it must
            ''' hold a ReportDocument or Nothing, or that cast throws.
            ''' </summary>
            Friend Shared Current As Object

            ''' <summary>
            ''' Does nothing when no changes are pending and shutdown is False. When no changes are
            ''' pending and shutdown is True, it only stops each entry's tasks.
            ''' </summary>
            Public Sub Run(ByVal shutdown As Boolean)
                ' Refreshed on every call, so the checks below and each entry's Load read the
                ' current input state.
                Enabled = NativeBridge.IsInputEnabled()
                If _hasChanges Then
                    DirectCast(_exportCanvas, Overlay.Menu).DrawMenu()
                    If Enabled Then
                        If NativeBridge.CheckOverlayFlag(ControlId.PhoneSelect, False) Then
                            UpdateSelection()
                        End If
                    End If
                    ' _counter caches the last seen selected index. A move from index 2 to 3 runs
                    ' WriteDetails and ApplyChanges once, then stores 3, so the pair does not
                    ' repeat until the index changes again.
                    If _counter <> DirectCast(DirectCast(_exportCanvas, Overlay.Menu)._currentPage, Overlay.Menu.MenuPage).SelectedIndex Then
                        WriteDetails()
                        ApplyChanges()
                        _counter = DirectCast(DirectCast(_exportCanvas, Overlay.Menu)._currentPage, Overlay.Menu.MenuPage).SelectedIndex
                    End If
                    If DirectCast(_exportCanvas, Overlay.Menu).IsSelectionSaved AndAlso Enabled AndAlso NativeBridge.ShowOverlay(ControlId.FrontendRight, False) Then
                        ToggleFlags()
                    End If
                    ' Once the menu stops reporting a saved selection, the pending state is
                    ' cleared. The target menu, if set, gets its selection restored and OpenedAt
                    ' stamped with the current time. Later calls then skip the drawing branch.
                    If _hasChanges AndAlso Not DirectCast(_exportCanvas, Overlay.Menu).IsSelectionSaved Then
                        _hasChanges = False
                        If _targetCanvas IsNot Nothing Then
                            DirectCast(_targetCanvas, Overlay.Menu).RestoreSelection()
                            DirectCast(_targetCanvas, Overlay.Menu).OpenedAt = Now
                        End If
                        _hasChanges = False
                    End If
                ElseIf shutdown Then
                    For Each item As ReportItem In Entries
                        item.StopTasks()
                    Next
                End If
            End Sub

            ''' <summary>
            ''' Returns the localized text for the id, typed as Object.
            ''' </summary>
            Friend Shared Function ResolveName(ByVal id As Integer) As Object
                Return Localization.StringTable.GetText(id)
            End Function

            Friend Shared Function HasNoCurrent() As Boolean
                Return Current Is Nothing
            End Function

            Friend Shared Function GetCurrent() As ReportDocument
                Return DirectCast(Current, ReportDocument)
            End Function

            ''' <summary>
            ''' Restores the selection of the given menu. The argument must be an Overlay.Menu or
            ''' the cast throws.
            ''' </summary>
            Friend Shared Sub ReleaseTimer(ByVal menu As Object)
                DirectCast(menu, Overlay.Menu).RestoreSelection()
            End Sub

            Friend Shared Function IsEnabled() As Boolean
                Return NativeBridge.IsInputEnabled()
            End Function

            ''' <summary>
            ''' Goes through ReadValue, so reading an entry can also rewrite and save its display
            ''' text.
            ''' </summary>
            Friend Shared Function GetEntryValue(ByVal item As Object) As Object
                Return DirectCast(item, ReportItem).ReadValue()
            End Function

            Friend Shared Function GetTimerValue(ByVal menu As Object) As Object
                Return DirectCast(menu, Overlay.Menu).GetSelectedItem()
            End Function

            ''' <summary>
            ''' Passes the key to the menu and returns the MenuGroup its ProcessKey yields.
            ''' </summary>
            Friend Shared Function FindBinding(ByVal menu As Object, ByVal key As Keys) As Overlay.Menu.MenuGroup
                Return DirectCast(menu, Overlay.Menu).ProcessKey(key)
            End Function

            Friend Shared Sub SaveEntry(ByVal item As Object)
                DirectCast(item, ReportItem).Write2()
            End Sub

            ''' <summary>
            ''' StrComp returns -1, 0 or 1. With textCompare True, "abc" and "ABC" compare as 0;
            ''' with binary comparison they give 1, because 'a' sorts after 'A'.
            ''' </summary>
            Friend Shared Function CompareText(ByVal left As Object, ByVal right As Object, ByVal textCompare As Boolean) As Integer
                Return StrComp(CStr(left), CStr(right), If(textCompare, CompareMethod.Text, CompareMethod.Binary))
            End Function

            Friend Shared Function GetNow() As DateTime
                Return Now
            End Function

            Friend Shared Function ConvertShort(ByVal value As Short) As Object
                Return NativeBridge.FormatDisplayName(value)
            End Function

            Friend Shared Function Concatenate(ByVal first As Object, ByVal second As Object) As Object
                Return CStr(first) & CStr(second)
            End Function

            Friend Shared Function BoolToText(ByVal value As Boolean) As Object
                ' CStr of a Boolean yields "True" or "False".
                Return CStr(value)
            End Function

            Friend Shared Sub Commit(ByVal menu As Object)
                DirectCast(menu, Overlay.Menu).DrawMenu()
            End Sub

            ''' <summary>
            ''' Does the same per-entry stop that Run performs on shutdown.
            ''' </summary>
            Friend Shared Sub ApplyEntry(ByVal item As Object)
                DirectCast(item, ReportItem).StopTasks()
            End Sub

            Partial Public Class ReportItem

                ''' <summary>
                ''' Owning document. Load casts it to ReportDocument to read Enabled, so it must be
                ''' set before Load runs.
                ''' </summary>
                Public Context As Object
                ''' <summary>
                ''' Load fills Category when the document is not Enabled, and Mode when it is. Both
                ''' are stored as integers by Write2.
                ''' </summary>
                Public Category As ControlId
                Public Mode As EntityKind
                Public PreviousCategory As ControlId
                Private _previousMode As EntityKind
                ''' <summary>
                ''' Section and _key address the INI entries. The other values are stored under
                ''' Section joined with fixed suffixes.
                ''' </summary>
                Public Section As Object
                Public BasePath As Object
                Public Label As Object
                Private _store As Object
                Private _key As Object
                ''' <summary>
                ''' Changed and Exists are persisted alongside the binding. Update forces each to
                ''' True when the stored binding is one of its listed controls.
                ''' </summary>
                Public Changed As Boolean
                Public Exists As Boolean
                Private _displayText As Object
                Friend Shared ActiveRunner As Object

                ''' <summary>
                ''' When the display text equals one particular looked-up text and CanProceed holds,
                ''' it is replaced with the display name for Mode and saved at once. Later calls
                ''' therefore skip the replacement.
                ''' </summary>
                Public Function ReadValue() As String
                    If CStr(_displayText) = CStr(LookupText(3958)) Then
                        If CanProceed() Then
                            _displayText = NativeBridge.LookupDisplayName(CType(Mode, ControlId), True)
                            Write2()
                        End If
                    End If
                    Return CStr(_displayText)
                End Function

                Public Sub Update()
                    ' Each read passes the field's current value as the fallback argument, so the
                    ' values held before Update serve as defaults.
                    Category = CType(DirectCast(_store, IniFile).ReadInt(CStr(Section), CStr(_key), CInt(Category), True), ControlId)
                    Mode = CType(DirectCast(_store, IniFile).ReadInt(CStr(ConcatTwo(Section, LookupText(47482))), CStr(_key), CInt(Mode), True), EntityKind)
                    _displayText = DirectCast(_store, IniFile).ReadStringWithDefault(CStr(ConcatTwo(Section, LookupText(47508))), CStr(_key), CStr(_displayText), True)
                    Changed = DirectCast(_store, IniFile).ReadBool(CStr(Section) & CStr(LookupText(47558)), CStr(_key), Changed, True)
                    Exists = DirectCast(_store, IniFile).ReadBool(CStr(ConcatTwo(Section, LookupText(47580))), CStr(_key), Exists, True)
                    ' Reads a per-key flag from a separate section, with True as the fallback.
                    ' Load passes False for this same section and key after a capture, and then
                    ' the flag forcing below is skipped.
                    If Not DirectCast(_store, IniFile).ReadBool(CStr(LookupText(47622)), CStr(_key), True, True) Then
                        Return
                    End If
                    ' Only Changed is rewritten here, not the whole entry. For example, a stored
                    ' Category of Attack with Changed False becomes True and is written back.
                    If Not Changed Then
                        If Category = ControlId.Aim OrElse Category = ControlId.Attack OrElse Category = ControlId.Cover OrElse Category = ControlId.Context OrElse Category = ControlId.Attack2 OrElse Category = ControlId.MeleeAttackAlternate OrElse Category = ControlId.MeleeAttackHeavy OrElse Category = ControlId.SelectNextWeapon OrElse Category = ControlId.SelectPrevWeapon OrElse Category = ControlId.MeleeAttackLight OrElse Category = ControlId.MeleeAttack1 OrElse Category = ControlId.MeleeAttack2 Then
                            Changed = True
                            ApplyStringOption(_store, ConcatTwo(Section, Localization.StringTable.GetText(47558)), _key, Changed)
                        End If
                    End If
                    ' Mirrors the Changed step for Mode, checking eleven EntityKind values and
                    ' writing Exists directly through WriteBool.
                    If Not Exists Then
                        If Mode = EntityKind.Aim OrElse Mode = EntityKind.Attack OrElse Mode = EntityKind.Cover OrElse Mode = EntityKind.Context OrElse Mode = EntityKind.Attack2 OrElse Mode = EntityKind.MeleeAttackAlternate OrElse Mode = EntityKind.MeleeAttackHeavy OrElse Mode = EntityKind.MeleeAttackLight OrElse Mode = EntityKind.MeleeAttack1 OrElse Mode = EntityKind.MeleeAttack2 OrElse Mode = EntityKind.SelectWeapon Then
                            Exists = True
                            DirectCast(_store, IniFile).WriteBool(CStr(ConcatTwo(Section, LookupText(47580))), CStr(_key), Exists)
                        End If
                    End If
                End Sub

                ''' <summary>
                ''' Uses the same section suffixes that Update reads: Category and Mode as integer
                ''' strings, then the display text, then the two flags.
                ''' </summary>
                Public Sub Write2()
                    ApplyStringPair(_store, Section, _key, IntToString(CInt(Category)))
                    ApplyStringPair(_store, ConcatTwo(Section, LookupText(47482)), _key, IntToString(CInt(Mode)))
                    ApplyStringPair(_store, ConcatTwo(Section, Localization.StringTable.GetText(47508)), _key, _displayText)
                    ApplyStringOption(_store, CStr(Section) & Localization.StringTable.GetText(47558), _key, Changed)
                    ApplyStringOption(_store, CStr(Section) & CStr(LookupText(47580)), _key, Exists)
                End Sub

                ''' <summary>
                ''' Returns the first control in an ordered candidate list that CheckOverlayState or
                ''' CheckOverlayFlag reports. Order sets priority: with input enabled, Aim is tested
                ''' before Attack, so Aim wins when both fire.
                ''' </summary>
                Private Function FindCategory() As ControlId
                    Dim controls As New List(Of ControlId)
                    If NativeBridge.IsInputEnabled() Then
                        controls.Add(ControlId.Aim)
                        controls.Add(ControlId.Attack)
                        controls.Add(ControlId.Sprint)
                        controls.Add(ControlId.Reload)
                        controls.Add(ControlId.Jump)
                        controls.Add(ControlId.Enter)
                        controls.Add(ControlId.Cover)
                        controls.Add(ControlId.MoveUpOnly)
                        controls.Add(ControlId.MoveDownOnly)
                        controls.Add(ControlId.MoveLeftOnly)
                        controls.Add(ControlId.MoveRightOnly)
                        controls.Add(ControlId.LookUpOnly)
                        controls.Add(ControlId.LookDownOnly)
                        controls.Add(ControlId.LookLeftOnly)
                        controls.Add(ControlId.LookRightOnly)
                        controls.Add(ControlId.Duck)
                        controls.Add(ControlId.LookBehind)
                        controls.Add(ControlId.Phone)
                        controls.Add(ControlId.CharacterWheel)
                        controls.Add(ControlId.WeaponWheelPrev)
                        controls.Add(ControlId.WeaponWheelNext)
                        controls.Add(ControlId.NextCamera)
                        controls.Add(ControlId.SelectWeapon)
                    End If
                    ' This block is appended in both cases. Duplicates of the first block do not
                    ' change the result, because the earlier occurrence is tested first.
                    controls.Add(ControlId.Jump)
                    controls.Add(ControlId.Attack)
                    controls.Add(ControlId.Reload)
                    controls.Add(ControlId.Context)
                    controls.Add(ControlId.Cover)
                    controls.Add(ControlId.Sprint)
                    controls.Add(ControlId.Duck)
                    controls.Add(ControlId.ReplayTools)
                    controls.Add(ControlId.Enter)
                    controls.Add(ControlId.Talk)
                    controls.Add(ControlId.Pickup)
                    controls.Add(ControlId.Detonate)
                    controls.Add(ControlId.ThrowGrenade)
                    controls.Add(ControlId.VehicleHeadlight)
                    controls.Add(ControlId.ReplayShowhotkey)
                    controls.Add(ControlId.CinematicSlowMo)
                    controls.Add(ControlId.WeaponSpecial2)
                    controls.Add(ControlId.LookBehind)
                    controls.Add(ControlId.NextCamera)
                    controls.Add(ControlId.InteractionMenu)
                    controls.Add(ControlId.SpecialAbilityPC)
                    controls.Add(ControlId.SelectWeapon)
                    controls.Add(ControlId.MoveUpOnly)
                    controls.Add(ControlId.MoveDownOnly)
                    controls.Add(ControlId.MoveLeftOnly)
                    controls.Add(ControlId.MoveRightOnly)

                    ' Appends each remaining enum value not yet listed, so any control can be
                    ' detected after the prioritized ones.
                    Dim values As Array = DirectCast(GetEnumValues(GetType(ControlId)), Array)
                    For Each name As String In values
                        If Not controls.Contains(CType(StringToInt(name), ControlId)) Then
                            controls.Add(CType(StringToInt(name), ControlId))
                        End If
                    Next

                    For Each control As ControlId In controls
                        If NativeBridge.CheckOverlayState(control, False) OrElse NativeBridge.CheckOverlayFlag(control, False) Then
                            Return control
                        End If
                    Next
                    ' -1 signals that nothing fired. Load keeps polling while it gets a negative
                    ' value.
                    Return CType(-1, ControlId)
                End Function

                ''' <summary>
                ''' Blocks until a control is captured or the capture is cancelled. Nothing is
                ''' written on cancel.
                ''' </summary>
                Public Sub Load()
                    Dim text As String
                    Dim control As ControlId
                    Dim prompt As String
                    ' Pauses 300 ms before the first poll.
                    WaitMilliseconds(300)
                    text = ""
                    ' Each pass rebuilds the prompt, choosing a different text when CanProceed
                    ' holds, draws it, polls once, then waits zero milliseconds before the next
                    ' pass.
                    Do
                        prompt = CStr(LookupText(47648))
                        If CanProceed() Then
                            prompt = Localization.StringTable.GetText(6666)
                        End If
                        NativeBridge.DrawPositionedLabel(ConcatThree(Localization.StringTable.GetText(47658), prompt, LookupText(47720)), "", False, CStr(LookupText(3370)), True, New Vector2(), New Vector2())
                        control = FindCategory()
                        ' These two controls always cancel. FrontendPause cancels only when the
                        ' document is Enabled.
                        If control = ControlId.FrontendPauseAlternate Then
                            Return
                        End If
                        If control = ControlId.PhoneCancel Then
                            Return
                        End If
                        If DirectCast(Context, ReportDocument).Enabled Then
                            If control = ControlId.FrontendPause Then
                                Return
                            End If
                        End If
                        If CInt(control) > -1 Then
                            Exit Do
                        End If
                        WaitMilliseconds(0)
                    Loop
                    ' When Enabled, the control is cast to EntityKind and its display text is
                    ' stored. Otherwise only Category changes, and the text is used just for the
                    ' confirmation label.
                    If DirectCast(Context, ReportDocument).Enabled Then
                        Mode = CType(control, EntityKind)
                        text = NativeBridge.LookupDisplayName(control, True)
                        _displayText = text
                    Else
                        Category = control
                        text = NativeBridge.LookupDisplayName(control, False)
                    End If
                    ' Persists the whole entry, then writes False for the flag that Update checks,
                    ' then shows a confirmation label built from BasePath and the control's text.
                    Write2()
                    ApplyStringOption(_store, LookupText(47622), _key, False)
                    NativeBridge.DrawLabel(ConcatFour(LookupText(47744), BasePath, Localization.StringTable.GetText(47770), text), CStr(ResolveDefault()), False, CStr(LookupText(3370)), True, 0.3, 0, 80)
                End Sub

            End Class
        End Class
    End Class
End Namespace
