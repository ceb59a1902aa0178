' Draws and drives a radial selection wheel for a formation group, once per frame through
' RunFrame. A script value read from ParentMenu decides whether the wheel is open: a press stamps
' the time, a release within 200 ms rebuilds the rows, and a hold past 200 ms opens the wheel.
' While it is open, the pointer kept in Origin moves with input, and the group nearest the
' pointer's heading is selected and drawn highlighted. When the wheel closes, the cell values are
' saved and the pointer position is written to the data table. IsSelected, IsBold and
' IsInteractive carry this open or closed state from one frame to the next.
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports GTA.Math
Imports App.Ini
Imports Localization

Namespace Audio
    Partial Public Class NativeBridge

        Partial Public Class FormationGroup
            <MethodImpl(MethodImplOptions.NoInlining)>
            Public Sub RunFrame()
                ' With no shadow or no members there is nothing to draw or select, so the frame
                ' ends here.
                If Not HasShadow Then Return
                If Members.Count = 0 Then Return

                If ParentMenu IsNot Nothing Then
                    Dim elapsed As TimeSpan
                    ' The first script value marks the start of a press, and its time becomes the
                    ' reference for both 200 ms checks below.
                    If ToBool(GetFirstScriptValue(ParentMenu)) Then
                        _lastFrame = Now
                    ElseIf ToBool(GetSecondScriptValue(ParentMenu)) Then
                        ' A release within 200 ms of the press counts as a tap. It only rebuilds
                        ' the rows and never opens the wheel.
                        elapsed = Now.Subtract(_lastFrame)
                        If elapsed.TotalMilliseconds < 200 AndAlso ShowBorder Then
                            RebuildRows()
                        End If
                    End If

                    If ToBool(GetThirdScriptValue(ParentMenu)) Then
                        elapsed = Now.Subtract(_lastFrame)
                        ' The wheel opens only after the hold has lasted more than 200 ms, so a
                        ' tap never flashes it open.
                        If elapsed.TotalMilliseconds > 200 AndAlso ShowTitle Then
                            If Not IsSelected Then
                                IsSelected = True
                                IsHovered = True
                                _activeItem = GetCurrentCell()
                                ' When the wheel opens, the offset stored for the active cell's Id
                                ' replaces Origin. A zero vector is treated as having no saved
                                ' offset, and the current pointer is kept.
                                Dim offset As Vector3 = CType(GetFormationOffset(CType(_activeItem, MenuCell).Id), Vector3)
                                If NotEqualVector3(offset, ZeroVector3()) Then
                                    Origin = offset
                                End If
                            End If
                            If BorderWidth <> 1 Then
                                SetTimeScale(CSng(BorderWidth))
                            End If
                        End If
                    ElseIf IsSelected Then
                        IsSelected = False
                        If BorderWidth <> 1 Then
                            SetTimeScale(1)
                        End If
                        If Not IsInteractive Then
                            ResetAll()
                        End If
                        CurrentCell = GetCurrentCell()
                        If CType(CurrentCell, MenuCell)._isActive Then
                            SaveCellValues()
                            AssignCellIndices()
                            _isLocked = False
                        Else
                            SaveCellValues()
                            ' For an inactive cell, the group stays locked unless the cell now
                            ' under the wheel has the same Id as the one captured when the wheel
                            ' opened. With no captured item, it always locks.
                            _isLocked = _activeItem Is Nothing OrElse Not (CType(_activeItem, MenuCell).Id = CType(CurrentCell, MenuCell).Id)
                        End If
                    End If
                End If

                If Not IsSelected Then
                    ' IsBold is set only while the wheel is drawn, so this block runs once, on the
                    ' first closed frame. It resets the zoom for the next opening and persists the
                    ' pointer's X, Y and Z.
                    If IsBold Then
                        IsBold = False
                        _zoomLevel = 0
                        If BorderWidth <> 1 Then
                            SetTimeScale(1)
                        End If
                        If _dataTable IsNot Nothing Then
                            CType(_dataTable, IniFile).WriteValue(StringTable.GetString(24054), CStr(ConcatThree(LookupValue(33698), Caption, LookupValue(34040))), CStr(FloatToString(Origin.X)))
                            SendMessage(_dataTable, StringTable.GetString(34082), ConcatThree(LookupValue(33698), Caption, StringTable.GetString(34040)), CStr(Origin.Y))
                            CType(_dataTable, IniFile).WriteValue(StringTable.GetString(34088), StringTable.GetString(33698) & CStr(Caption) & CStr(LookupValue(34040)), CStr(Origin.Z))
                        End If
                    End If
                    If Not IsInteractive Then
                        ' IsInteractive is cleared while the wheel is open and restored here. This
                        ' lets the release path above know whether ResetAll is needed.
                        IsInteractive = True
                    End If
                    Return
                End If

                If CountMembers(Members) = 0 Then Return

                ' While the dirty flag is set, every cell's payload texture is drawn once at a
                ' tiny size in a fully transparent colour. Any exception from that pass is
                ' swallowed, and the flag is cleared first so the pass does not repeat.
                If _isDirty Then
                    _isDirty = False
                    Try
                        For Each dirtyGroup As MarkerGroup In Members
                            For Each dirtyCell As MenuCell In dirtyGroup._nodes
                                NativeBridge.DrawHudTexture(dirtyCell._payload, New Vector2(1.0F, 1.0F), New Vector2(0.001F, 0.001F), 0, MakeColor(0, 0, 0, 0), 10, 0, 0, 1, New Vector2())
                            Next
                        Next
                    Catch ex As Exception
                    End Try
                End If

                If IsInteractive Then
                    IsInteractive = False
                    ' Cell indices are reassigned only on the first open frame, when IsInteractive
                    ' is still true from the closed state.
                    AssignCellIndices()
                End If

                IsBold = True
                If BorderWidth <> 1 Then
                    SetTimeScale(CSng(BorderWidth))
                End If
                SetFlag(False)

                Dim centerX As Double = 0.5
                Dim centerY As Double = 0.5
                ' Groups are spaced evenly around the circle, starting at Radius. Four groups, for
                ' example, sit 90 degrees apart.
                Dim angleStep As Double = 360 / CountMembers(Members)
                Dim angle As Double = Radius
                Dim center As New Vector3(CSng(centerX), CSng(centerY), 0.0F)
                Dim baseSize As Vector2 = CaptionOffset
                ' The spread uses the zoom from before this frame's increment, so the wheel grows
                ' from zero. The zoom climbs 0.035 per frame and stops once it reaches 0.25. After
                ' eight frames it stays at 0.28.
                Dim spread As Double = _zoomLevel * Scale
                ' Multiplying screen X by height over width keeps the circle round on wide
                ' screens. At 1920 by 1080 the factor is 0.5625.
                Dim aspect As Double = GTA.Game.ScreenResolution.Height / GetScreenResolution().Width

                If Not (_zoomLevel >= 0.25) Then
                    _zoomLevel += 0.035
                End If

                ' Input nudges the pointer by one hundredth of each reading per frame, before it
                ' is renormalised below.
                Origin.X = CSng(Origin.X + NativeBridge.CalculateBrightness(NativeBridge.IsInputEnabled()) * 0.01)
                Origin.Y = CSng(Origin.Y + NativeBridge.CalculateContrast(HasPendingState()) * 0.01)

                Dim pivot As New Vector3(0.5F, 0.5F, 0.0F)
                Dim direction As Vector3 = NormalizeVector3(SubtractVector3(New Vector3(Origin.X, Origin.Y, 0.0F), pivot))
                Weight = GetVectorHeading(direction)

                Dim textScale As Double = 0.68
                Dim labelSize As Vector2 = ScaleVector2(New Vector2(0.0449F, 0.0789F), CSng(Scale2))
                ' The label sits along the pointer's direction at 0.68 of the current spread. It
                ' is then corrected for aspect, shifted right by 0.24 less its width, and centred
                ' vertically.
                Dim labelPos As New Vector2(AddVector3(pivot, ScaleVector3(ScaleVector3(direction, CSng(spread)), CSng(textScale))).X, AddVector3(pivot, ScaleVector3(ScaleVector3(direction, CSng(spread)), CSng(textScale))).Y)
                ' Origin is pulled back to exactly one unit from the screen centre along its
                ' direction. The pointer therefore keeps only a heading, and its distance never
                ' accumulates.
                Origin = AddVector3(pivot, direction)
                labelPos.X = CSng(labelPos.X * aspect)
                labelPos.X = CSng(labelPos.X + (0.24 - labelSize.X))
                labelPos.Y = CSng(labelPos.Y - labelSize.Y * 0.5)

                If IsWrapped Then
                    If CompareStrings(Heading, "", False) <> 0 Then
                        NativeBridge.DrawHudTexture(Heading, SubtractVector2(Padding, ScaleVector2(SubtractVector2(TooltipOffset, New Vector2(1.0F, 1.0F)), 0.5F)), TooltipOffset, 0, Color.FromArgb(CInt(BackgroundColor.A * Opacity), BackgroundColor.R, BackgroundColor.G, BackgroundColor.B), 100, Row, Column, 1, New Vector2())
                    End If
                    Dim showFallback As Boolean = False
                    If CompareStrings(Label, "", False) <> 0 Then
                        showFallback = Not NativeBridge.DrawHudTexture(Label, labelPos, labelSize, 0, BorderColor, 100, CShort(Row + 20), CShort(Column + 20), 1, New Vector2())
                    Else
                        showFallback = True
                    End If
                    ' Text stands in for the label when no label texture is named or the texture
                    ' fails to draw.
                    If showFallback Then
                        Overlay.Menu.DrawText(LookupValue(24054), labelPos.X, labelPos.Y, Nothing, False, True, 0.3, 0, True, 80)
                    End If
                End If

                Dim selectedGroup As MarkerGroup = Nothing
                ' The start value of 1000 is above any expected heading difference, so the first
                ' group always becomes the initial best. The strict comparison means that on a tie
                ' the earlier group wins.
                Dim bestDistance As Double = 1000
                For Each candidate As MarkerGroup In Members
                    ' Each group's position is computed exactly as in the drawing loop below. Both
                    ' loops start at Radius and step by angleStep, so the chosen group matches the
                    ' drawn one.
                    Dim candidateOffset As Vector3 = ScaleVector3(ToVector3FromDouble(angle), CSng(spread))
                    candidateOffset.X = CSng(candidateOffset.X * aspect)
                    Dim candidatePos As Vector3 = AddVector3(center, candidateOffset)
                    angle += angleStep
                    Dim flatPos As New Vector2(candidatePos.X, candidatePos.Y)
                    Dim planarPos As New Vector3(flatPos.X, flatPos.Y, 0.0F)
                    Dim distance As Double = AbsoluteValue(CalculateRatio(NativeBridge.GetHeading(Vector3.Normalize(planarPos - pivot)), Weight))
                    If Not (distance >= bestDistance) Then
                        bestDistance = distance
                        selectedGroup = candidate
                    End If
                Next

                If selectedGroup IsNot Nothing Then
                    ' While a group is selected, the game's weapon-wheel controls are switched off
                    ' so they don't act at the same time.
                    SetMemberFlag(ControlId.WeaponWheelNext, False)
                    SetMemberFlag(ControlId.WeaponWheelPrev, False)
                    SetMemberFlag(ControlId.SelectNextWeapon, False)
                    SetMemberFlag(ControlId.SelectPrevWeapon, False)
                    ' Groups holding more than one cell show a hint box. Attack and the two phone
                    ' scroll controls then cycle through that group's cells.
                    If CountNodes(selectedGroup._nodes) > 1 Then
                        DrawBox(0.907, 0.946, 0.184, 0.07, MakeColor(200, 0, 0, 0))
                        Overlay.Menu.DrawText(LookupValue(33814), 0.82, 0.923, DefaultColor(), False, True, 0.3, 0, False, 80)
                        If NativeBridge.ShowOverlay(ControlId.Attack, False) Then
                            IterateMember(selectedGroup, True)
                        ElseIf NativeBridge.ShowOverlay(ControlId.PhoneScrollBackward, False) Then
                            IterateMember(selectedGroup, False)
                        ElseIf NativeBridge.ShowOverlay(ControlId.PhoneScrollForward, False) Then
                            selectedGroup.IterateBackward(False)
                        End If
                    End If
                    ' The chosen page and cell index are stored so that the close path can read
                    ' the selection.
                    _currentPageIndex = Members.IndexOf(selectedGroup)
                    _cellIndex = selectedGroup._index
                End If

                angle = Radius
                Dim titleText As String = ""
                Dim hintText As String = ""
                ' Each group takes its own draw layer, offset by Row and Column. A drawn Hint
                ' takes one extra layer, so the icon stays above its highlight.
                Dim layer As Integer = 1

                For Each group As MarkerGroup In Members
                    Dim itemOffset As Vector3 = ScaleVector3(ToVector3FromDouble(angle), CSng(spread))
                    itemOffset.X = CSng(itemOffset.X * aspect)
                    Dim itemPos As Vector3 = AddVector3(center, itemOffset)
                    angle += angleStep
                    Dim hidden As Boolean = False

                    ' A group is highlighted when its current cell has the same Id as the selected
                    ' group's current cell. It is then drawn MinWidth times larger in
                    ' SelectedColor, and it supplies the title and hint text.
                    If CType(GetCurrentNode(selectedGroup), MenuCell).Id = group._nodes(group._index).Id Then
                        If IsWrapped Then
                            If CompareStrings(Hint, "", False) <> 0 Then
                                NativeBridge.DrawHudTexture(Hint, SubtractVector2(New Vector2(itemPos.X, itemPos.Y), ScaleVector2(baseSize * CSng(MinWidth), CSng(LineHeight)) * 0.5F), ScaleVector2(ScaleVector2(baseSize, CSng(MinWidth)), CSng(LineHeight)), 0, SelectedColor, 100, CShort(layer + Row), CShort(Column + layer), 1, New Vector2())
                                layer += 1
                            End If
                            hidden = Not NativeBridge.DrawHudTexture(group._nodes(group._index)._payload, SubtractVector2(New Vector2(itemPos.X, itemPos.Y), ScaleVector2(ScaleVector2(baseSize, CSng(MinWidth)), 0.5F)), baseSize * CSng(MinWidth), 0, SelectedColor, 100, CShort(layer + Row), CShort(Column + layer), 1, New Vector2())
                        End If
                        titleText = CStr(group._nodes(group._index)._label)
                        ' The hint text is the cell's payload after two text replacements. It is
                        ' drawn as a texture at TitleOffset at the end.
                        hintText = CStr(ReplaceText(ReplaceText(group._nodes(group._index)._payload, LookupValue(33972), LookupValue(33984)), StringTable.GetString(34006), StringTable.GetString(34018)))
                    ElseIf IsWrapped Then
                        hidden = Not NativeBridge.DrawHudTexture(group._nodes(group._index)._payload, SubtractVector2(New Vector2(itemPos.X, itemPos.Y), ScaleVector2(baseSize, 0.5F)), baseSize, 0, BackgroundColor2, 100, CShort(layer + Row), CShort(Column + layer), 1, New Vector2())
                    End If

                    If group._nodes.Count > 1 AndAlso IsEnabled AndAlso group Is selectedGroup Then
                        Dim spacing As Double = 0.008
                        For Each cell As MenuCell In group._nodes
                            ' The sub-cells form a centred row below the icon, 0.016 apart. With
                            ' three cells the X offsets are -0.016, 0 and 0.016.
                            Dim cellPos As Vector3 = AddVector3(itemPos, New Vector3(CSng(spacing - CountNodes(group._nodes) * 0.016 * 0.5), CSng(baseSize.Y * 0.65), 0.0F))
                            Dim cellSize As Vector2 = ScaleVector2(baseSize, 0.35F)
                            spacing += 0.016
                            Dim cellColor As Color = BackgroundColor2
                            If cell Is selectedGroup.GetCurrentNode() Then
                                cellColor = SelectedColor
                            End If
                            ' Sub-cells reuse the layer of their group's icon, which is layer
                            ' minus 1.
                            NativeBridge.DrawHudTexture(cell._payload, SubtractVector2(New Vector2(cellPos.X, cellPos.Y), ScaleVector2(cellSize, 0.5F)), cellSize, 0, cellColor, 100, CShort(layer - 1 + Row), CShort(Column + layer - 1), 1, New Vector2())
                        Next
                    End If

                    If hidden AndAlso IsWrapped Then
                        ' The cell's label is written as text where its icon texture could not be
                        ' drawn.
                        Overlay.Menu.DrawText(group._nodes(group._index)._label, itemPos.X, itemPos.Y, Nothing, False, True, 0.3, 0, True, 80)
                    End If
                    layer += 1
                Next

                If EqualVector2(Position, New Vector2()) Then
                    ' A zero Position is taken as unset and falls back to the screen centre.
                    Position = New Vector2(0.5F, 0.5F)
                End If

                If Not IsWrapped Then Return

                Dim showCaption As Boolean = True
                If NotEqualVector2(TitleOffset, New Vector2()) Then
                    ' The title text at Position is shown only when no hint texture is drawn at
                    ' TitleOffset. That happens when TitleOffset is zero or the texture fails to
                    ' draw.
                    If NativeBridge.DrawHudTexture(hintText, TitleOffset, ItemSize, 0, TitleColor, 100, 0, 0, 1, New Vector2()) Then
                        showCaption = False
                    End If
                End If
                If showCaption Then
                    Overlay.Menu.DrawText(titleText, Position.X, Position.Y, DefaultColor(), True, True, 0.3, 0, True, 80)
                End If
            End Sub
        End Class

    End Class
End Namespace
