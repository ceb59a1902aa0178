' Keeps a grid of selectable cells arranged as rows, tracks which cell is selected, and stores
' that selection through the IniFile held in _dataTable. Initialize sets the display properties
' and then restores each row's stored index and the selected cell. After a new choice,
' SaveCellValues writes those values back. RebuildRows steps to the next eligible cell,
' TakeRefreshFlag reports each such change once, and GetCurrentCell turns the page and cell
' indices into a cell.
Imports App.Ini

Namespace Audio
Partial Public Class NativeBridge
    Partial Public Class FormationGroup

        Public Sub Initialize()
            CaptionOffset = New GTA.Math.Vector2(0.05F, 0.09F)
            Label = ConcatStrings(CreateObject(), LookupValue(4224))
            BorderColor = DefaultColor()
            Scale2 = 1
            Heading = ConcatStrings(CreateObject(), Localization.StringTable.GetString(33652))
            BackgroundColor2 = System.Drawing.Color.FromArgb(200, 150, 150, 150)
            Position = New GTA.Math.Vector2(0.5F, 0.9F)
            AssignCellIndices()
        End Sub

        Public Function GetRows() As List(Of MarkerGroup)
            Return Members
        End Function

        ''' <summary>
        ''' Scans the rows in order and returns the first cell whose Id matches, or Nothing when no
        ''' cell matches.
        ''' </summary>
        Public Function FindCell(ByVal id As Integer) As MenuCell
            For Each group As MarkerGroup In Members
                For Each cell As MenuCell In group._nodes
                    If cell.Id = id Then
                        Return cell
                    End If
                Next
            Next
            Return Nothing
        End Function

        Public Sub AddRow(ByVal row As MarkerGroup)
            Members.Add(row)
        End Sub

        Private Sub SaveCellValues()
            Dim cell As MenuCell = Nothing
            ' With no rows there is nothing to store.
            If CountMembers(Members) = 0 Then Exit Sub
            For Each row As MarkerGroup In Members
                ' Each row's index is written under a key made from the row's position in Members,
                ' so reordering the rows changes which stored value a row reads back.
                CType(_dataTable, IniFile).WriteString(DirectCast(ToStringValue(Members.IndexOf(row)), String), DirectCast(ConcatThree(LookupValue(33698), Caption, LookupValue(33710)), String), DirectCast(ToStringValue(row._index), String))
            Next
            cell = GetCurrentCell()
            ' An active current cell is not recorded as the selection.
            If cell._isActive Then Exit Sub
            SendMessage(_dataTable, Localization.StringTable.GetString(33734), ConcatThree(Localization.StringTable.GetString(33698), Caption, LookupValue(33742)), ToStringValue(cell.Id))
        End Sub

        Private Sub AssignCellIndices()
            If Not CountMembers(Members) = 0 Then
                For Each row As MarkerGroup In Members
                    ' Reads the index stored for this row position and uses 0 when it is absent.
                    row._index = CType(_dataTable, IniFile).ReadInt(DirectCast(ToStringValue(Members.IndexOf(row)), String), DirectCast(ConcatThree(LookupValue(33698), Caption, LookupValue(33710)), String), 0, True)
                    ' Out-of-range values are clamped: for a row of 4 cells, a stored 7 or -2 both
                    ' become 0.
                    If row._index > CountNodes(row._nodes) - 1 Then
                        row._index = 0
                    ElseIf row._index < 0 Then
                        row._index = 0
                    End If
                Next
                ' The default is the first cell of the first row, so that row must hold at least
                ' one cell.
                Dim id As Integer = CType(_dataTable, IniFile).ReadInt(DirectCast(LookupValue(33734), String), DirectCast(LookupValue(33698), String) & DirectCast(Caption, String) & Localization.StringTable.GetString(33742), Members(0)._nodes(0).Id, True)
                For Each row As MarkerGroup In Members
                    For Each cell As MenuCell In row._nodes
                        If cell.Id = id Then
                            _currentPageIndex = Members.IndexOf(row)
                            _cellIndex = row._nodes.IndexOf(cell)
                            ' Exit For leaves only the inner loop, and the outer loop keeps
                            ' scanning the remaining rows.
                            Exit For
                        End If
                    Next
                Next
            End If
        End Sub

        Public Function GetCurrentCell() As MenuCell
            If Not CountMembers(Members) = 0 Then
                ' Negative indices are raised to 0, but indices past the end of the lists are not
                ' checked here.
                If _currentPageIndex < 0 Then
                    _currentPageIndex = 0
                End If
                If _cellIndex < 0 Then
                    _cellIndex = 0
                End If
                GetCurrentCell = Members(_currentPageIndex)._nodes(_cellIndex)
            Else
                ' With no rows, one placeholder cell with Id 0 is created lazily and reused.
                If _defaultCell Is Nothing Then
                    _defaultCell = New MenuCell(0, "", "", False, False)
                End If
                GetCurrentCell = CType(_defaultCell, MenuCell)
            End If
        End Function

        Private Sub RebuildRows()
            ' An empty _allRows marks the start of a search, so the rows are copied and the cursor
            ' starts at the current selection.
            If CountMembers(_allRows) = 0 Then
                _allRows.AddRange(Members)
                _gridY = _currentPageIndex
                _cellCursor = _cellIndex
            End If
            ' Advances one cell, wrapping to the next row and from the last row back to the first.
            ' With rows of 3 and 2 cells, (0,2) moves to (1,0) and (1,1) moves to (0,0).
            _cellCursor += 1
            If _cellCursor > CountNodes(_allRows(_gridY)._nodes) - 1 Then
                _cellCursor = 0
                _gridY += 1
                If _gridY > CountMembers(_allRows) - 1 Then
                    _gridY = 0
                End If
            End If

            ' A cell is chosen only when it is neither active nor locked. Choosing it clears the
            ' copied rows so the next search starts afresh, stores the selection and raises the
            ' refresh flag.
            If Not _allRows(_gridY)._nodes(_cellCursor)._isActive Then
                If Not _allRows(_gridY)._nodes(_cellCursor)._isLocked Then
                    _allRows.Clear()
                    _currentPageIndex = _gridY
                    _cellIndex = _cellCursor
                    Members(_currentPageIndex)._index = _cellIndex
                    CurrentCell = GetCurrentCell()
                    ShowSubtitle(ConcatStrings(LookupValue(33778), CType(CurrentCell, MenuCell)._label))
                    SaveCellValues()
                    _isLocked = True
                    Exit Sub
                End If
            End If
            ' Otherwise the following cell is tried by recursion.
            RebuildRows()
        End Sub

        ''' <summary>
        ''' Returns True once after RebuildRows makes a selection, then False until the next one.
        ''' </summary>
        Public Function TakeRefreshFlag() As Boolean
            If _isLocked Then
                _isLocked = False
                Return True
            Else
                Return False
            End If
        End Function
    End Class
End Class
End Namespace
