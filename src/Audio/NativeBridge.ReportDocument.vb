' Measures and paints a boxed list of text labels, and builds and drives a menu whose options
' mirror a list of report items. OverlayState estimates each label's width from a per-character
' table and keeps the widest line. It moves the box left if it would pass a right edge of 1, then
' draws a background rectangle and the labels one below another. ReportDocument gathers items
' through AddItem, and Export builds the menu once, with one option per item plus a final extra
' option, then fills each option's detail lines. Key presses then flip or reload the item whose
' Section text matches the selected option's label, and IsEnabled decides which fields are shown
' and flipped.
Namespace Audio
Partial Public Class NativeBridge

    Partial Public Class OverlayState

        ''' <summary>
        ''' The lines start empty; the caller adds them and sets the position and colours.
        ''' </summary>
        Public Sub New()
            Labels = New List(Of String)()
        End Sub

        ''' <summary>
        ''' Width is estimated, not measured: each character adds a fraction of _charWidth. For "Hi"
        ''' with _charWidth 0.01, that is 0.009 for H, 0.0025 for i and 0.018 of padding, giving
        ''' 0.0295.
        ''' </summary>
        Public Sub Paint()
            For Each text As String In Labels
                Dim width As Double = 0
                For index As Integer = 0 To LengthOf(text) - 1
                    Select Case CharAt(text, index)
                        ' Narrow glyphs count as a quarter of a character width.
                        Case " "c, "!"c, ","c, "-"c, "."c, ":"c, ";"c, "I"c, "["c, "]"c, "i"c, "j"c, "l"c, "r"c, "t"c, "{"c, "|"c, "}"c
                            width += _charWidth * 0.25
                        ' Wide glyphs count as a full character width, and every other character
                        ' counts as 0.9.
                        Case "M"c, "W"c, "m"c, "w"c
                            width += _charWidth
                        Case Else
                            width += _charWidth * 0.9
                    End Select
                Next
                ' Each line gets 1.8 character widths of padding before it is compared.
                width += _charWidth * 1.8
                ' _lineWidth is never lowered here, so the box keeps the widest line seen across
                ' every call, not just the current labels.
                If width > _lineWidth Then
                    _lineWidth = width
                End If
            Next
            Dim boxWidth As Double = _lineWidth
            Dim boxHeight As Double = Labels.Count * _itemHeight
            ' If the right edge would pass 1, Brightness is pulled left by the overshoot, so the
            ' edge lands on 1. For example, 0.9 with a width of 0.2 becomes 0.8. The change stays
            ' in Brightness for later calls.
            If Brightness + boxWidth > 1 Then
                Brightness -= Brightness + boxWidth - 1
            End If
            ' DrawText forwards to DrawRectangle, and the position passed is the box origin plus
            ' 0.49 of its size on each axis.
            DrawText(Brightness + boxWidth * 0.49, Contrast + boxHeight * 0.49, boxWidth, boxHeight, BackColor)
            Dim offset As Double = 0
            For Each label As String In Labels
                Overlay.Menu.DrawText(label, Brightness, Contrast + offset, PrimaryColor, False, True, LineSpacing, 0, True, 80)
                ' The line step is 0.0205 scaled by Lightness, separate from the _itemHeight used
                ' for the box height.
                offset += 0.0205 * Lightness
            Next
        End Sub

        Friend Shared Sub Refresh()
            Global.k.Bootstrap.Run()
        End Sub

        Friend Shared Function WhiteColor() As Drawing.Color
            Return Drawing.Color.White
        End Function

        Friend Shared Function MakeColor(alpha As Integer, red As Integer, green As Integer, blue As Integer) As Drawing.Color
            Return Drawing.Color.FromArgb(alpha, red, green, blue)
        End Function

        ''' <summary>
        ''' DirectCast throws when value is not a String, and Chars throws when index is outside the
        ''' string.
        ''' </summary>
        Friend Shared Function CharAt(value As Object, index As Integer) As Char
            Return DirectCast(value, String).Chars(index)
        End Function

        Friend Shared Function LengthOf(value As Object) As Integer
            Return DirectCast(value, String).Length
        End Function

        Friend Shared Sub DrawText(x As Double, y As Double, width As Double, height As Double, color As Drawing.Color)
            Overlay.Menu.DrawRectangle(x, y, width, height, color)
        End Sub
    End Class

#Region "Menu Class"
    Partial Public Class ReportDocument


#Region "Fields"

        ''' <summary>
        ''' Passed as a String to every ReportItem that AddItem creates.
        ''' </summary>
        Private _defaultKey As Object
        Public Entries As New List(Of ReportItem)
        Private _targetCanvas As Object
        Private _hasChanges As Boolean
        Private _exportCanvas As Object, _pendingState As Object
        Private _counter As Integer
        Public Enabled As Boolean
#End Region

        ''' <summary>
        ''' An empty key falls back to the name. Duplicate names are still added, but later lookups
        ''' by label return only the first match.
        ''' </summary>
        Public Function AddItem(name As String, control As ControlId, kind As EntityKind, settings As App.Ini.IniFile, Optional key As String = "", Optional isToggle As Boolean = False, Optional isActive As Boolean = False) As ReportItem
            If key = "" Then key = name
            Dim item As New ReportItem(name, control, kind, settings, DirectCast(_defaultKey, String), key, isToggle, isActive)
            ' The item keeps a reference to this document as its Context.
            item.Context = Me
            Entries.Add(item)
            Return item
        End Function

        Public Sub Export(menu As Overlay.Menu)
            ' _hasChanges makes Export a one-time call: once set, later calls return at once, and
            ' nothing in this file clears it.
            If _hasChanges Then
                Exit Sub
            End If
            _hasChanges = True
            _targetCanvas = menu
            If _exportCanvas Is Nothing Then
                _exportCanvas = New Overlay.Menu(Localization.StringTable.GetString(30034), False, False)
                For Each item In Entries
                    ' Each option's label is the item's Section, which is the text FindItem and
                    ' FindByName later match on.
                    CType(_exportCanvas, Overlay.Menu).AddOption(DirectCast(item.Section, String), DirectCast(item.BasePath, String) & DirectCast(ResolveName(30074), String), GetText(item), -1, False, Nothing)
                Next
                CType(_exportCanvas, Overlay.Menu).AddOption(DirectCast(ResolveName(1542), String), DirectCast(ResolveName(30086), String), "", -1, False, Nothing)
                WriteDetails()
            End If
            ReleaseTimer(_exportCanvas)
        End Sub

        ''' <summary>
        ''' When IsEnabled is true, the item's entry value is shown; otherwise the display name for
        ''' its Category is shown.
        ''' </summary>
        Public Function GetText(item As ReportItem) As String
            Dim text As String
            If IsEnabled() Then
                text = DirectCast(GetEntryValue(item), String)
            Else
                text = NativeBridge.LookupDisplayName(item.Category, False)
            End If
            Return text
        End Function

        ''' <summary>
        ''' Uses plain = comparison against the label of the option taken from the menu, and returns
        ''' Nothing when no Section matches.
        ''' </summary>
        Private Function FindItem() As ReportItem
            Dim found As ReportItem = Nothing
            For Each item In Entries
                If DirectCast(item.Section, String) = DirectCast(DirectCast(GetTimerValue(_exportCanvas), Overlay.Menu.MenuItem).Label, String) Then
                    found = item
                    Exit For
                End If
            Next
            Return found
        End Function

        ''' <summary>
        ''' Keys are ignored until the menu exists and reports a saved selection. T toggles a flag,
        ''' and a key bound to the Selected group refreshes the selection.
        ''' </summary>
        Public Sub HandleKey(key As Windows.Forms.Keys)
            If _exportCanvas Is Nothing Then Exit Sub
            If Not CType(_exportCanvas, Overlay.Menu).IsSelectionSaved Then Exit Sub
            If key = Windows.Forms.Keys.T Then
                ToggleFlags()
            ElseIf FindBinding(_exportCanvas, key) = Overlay.Menu.MenuGroup.Selected Then
                UpdateSelection()
            End If
        End Sub

        ''' <summary>
        ''' IsEnabled decides whether Exists or Changed is flipped. The entry is then saved, and the
        ''' detail lines are rewritten so the new value appears.
        ''' </summary>
        Private Sub ToggleFlags()
            Dim selected = FindItem()
            If selected Is Nothing Then Exit Sub
            If IsEnabled() Then
                selected.Exists = Not selected.Exists
            Else
                selected.Changed = Not selected.Changed
            End If
            SaveEntry(selected)
            WriteDetails()
        End Sub

        Private Sub UpdateSelection()
            ' Choosing the option labelled with string 1542 saves the menu selection instead of
            ' reloading an item.
            If CompareText(CType(_exportCanvas, Overlay.Menu).GetSelectedItem().Label, Localization.StringTable.GetString(1542), False) = 0 Then
                CType(_exportCanvas, Overlay.Menu).SaveSelection()
            Else
                Dim selected = FindItem()
                If selected IsNot Nothing Then
                    selected.Load()
                    DirectCast(GetTimerValue(_exportCanvas), Overlay.Menu.MenuItem).Detail = GetText(selected)
                End If
            End If
            ' OpenedAt is stamped on both branches.
            CType(_exportCanvas, Overlay.Menu).OpenedAt = GetNow()
        End Sub

        ''' <summary>
        ''' IsEnabled is read once, so all options are filled in the same mode. Each matched option
        ''' gets three lines: a value, a flag and a fixed closing text.
        ''' </summary>
        Private Sub WriteDetails()
            Dim enabled As Boolean = IsEnabled()
            For Each menuItem In DirectCast(CType(_exportCanvas, Overlay.Menu)._currentPage, Overlay.Menu.MenuPage).Items
                Dim selected = FindByName(menuItem)
                ' Lines are cleared on every item. When no entry matches the item's label, the item
                ' is left with no lines.
                menuItem.Lines.Clear()
                If selected IsNot Nothing Then
                    If enabled Then
                        menuItem.Lines.Add(DirectCast(Concatenate(ResolveName(30102), NativeBridge.FormatDisplayName(CShort(selected.Mode))), String))
                    Else
                        menuItem.Lines.Add(DirectCast(ResolveName(30102), String) & DirectCast(ConvertShort(CShort(selected.Category)), String))
                    End If
                    If enabled Then
                        menuItem.Lines.Add(DirectCast(Concatenate(ResolveName(30132), BoolToText(selected.Exists)), String))
                    Else
                        menuItem.Lines.Add(DirectCast(Concatenate(ResolveName(30132), BoolToText(selected.Changed)), String))
                    End If
                    If enabled Then
                        menuItem.Lines.Add(DirectCast(ResolveName(30284), String))
                    Else
                        menuItem.Lines.Add(DirectCast(ResolveName(30192), String))
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Re-reads every matched item's value and refreshes the detail text of its option; options
        ''' with no matching entry are left as they are.
        ''' </summary>
        Private Sub ApplyChanges()
            Dim enabled As Boolean = IsEnabled()
            For Each menuItem In DirectCast(CType(_exportCanvas, Overlay.Menu)._currentPage, Overlay.Menu.MenuPage).Items
                Dim found = FindByName(menuItem)
                If found IsNot Nothing Then
                    found.ReadValue()
                    menuItem.Detail = GetText(found)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the first entry whose Section matches the option label through CompareText, or
        ''' Nothing, which the callers skip.
        ''' </summary>
        Private Function FindByName(menuItem As Overlay.Menu.MenuItem) As ReportItem
            For Each item In Entries
                If CompareText(item.Section, menuItem.Label, False) = 0 Then
                    Return item
                End If
            Next
            Return Nothing
        End Function
    End Class
#End Region

End Class
End Namespace
