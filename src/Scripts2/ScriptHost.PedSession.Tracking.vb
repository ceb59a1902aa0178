' Registers peds in a session's tracking lists and writes three handle lists to files under
' _basePath. Each Track method adds the ped's handles to a pair of lists only once, marks the
' session changed, stamps _lastSave and appends a new CombatGroup, then returns the group that
' FindEntry locates. WriteReports holds off while a flush is pending, reloads handle files at most
' once per second, and skips writing when nothing changed within the last second.
Imports STP.Classes
Imports System.IO
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Scripts2

Namespace Scripts2
Partial Public Class ScriptHost

    Partial Public Class PedSession


        ''' <summary>
        ''' Scans _pendingEvents in order and returns the first CombatGroup whose Target matches the
        ''' ped through MatchesValue, or Nothing when no group matches.
        ''' </summary>
        Private Function FindEntry(o As Ped) As CombatGroup
            For Each entry In _pendingEvents
                If MatchesValue(entry.Target, o) Then
                    Return entry
                End If
            Next

            Return Nothing
        End Function

        Public Function TrackPed(o As Ped) As CombatGroup
            ' The membership check stops a ped from being registered twice; a repeat call only
            ' looks up the existing group.
            If Not _primaryCodes.Contains(GetEntityHandle(o)) Then
                _primaryCodes.Add(GetEntityHandle(o))
                _holdCodes.Add(o.Handle)
                _changed = True
                _lastSave = CurrentTime()
                _pendingEvents.Add(New CombatGroup(Me, o))
                ' FindEntry returns the first match, so if another Track method already added a
                ' group for this ped, that earlier group is the one flagged.
                FindEntry(o).IsActive = True
            End If

            Return FindEntry(o)
        End Function

        Public Function TrackNewPed(o As Ped) As CombatGroup
            If Not _knownKeys.Contains(GetEntityHandle(o)) Then
                _knownKeys.Add(GetEntityHandle(o))
                _despawnedHandles.Add(o.Handle)
                _changed = True
                _lastSave = CurrentTime()
                _pendingEvents.Add(New CombatGroup(Me, o))
                FindEntry(o).IsAvailable = True
            End If

            Return FindEntry(o)
        End Function

        Public Function TrackHandle(o As Ped) As CombatGroup
            If Not _knownHandles.Contains(GetEntityHandle(o)) Then
                _knownHandles.Add(o.Handle)
                _pendingKeys.Add(GetEntityHandle(o))
                _changed = True
                _lastSave = CurrentTime()
                ' Unlike the other two methods, this one sets no flag on the new group.
                _pendingEvents.Add(New CombatGroup(Me, o))
            End If

            Return FindEntry(o)
        End Function

        Public Sub WriteReports()
            Dim elapsed As TimeSpan
            Dim writer As StreamWriter

            ' While a flush is pending, nothing happens until 3000 ms after _lastPressTime; for
            ' example, 1200 ms after the press the method returns without reloading or writing.
            If _flushPending Then
                elapsed = CurrentTime().Subtract(_lastPressTime)
                If elapsed.TotalMilliseconds >= 3000 Then
                    _flushPending = False
                Else
                    Exit Sub
                End If
            End If

            elapsed = CurrentTime().Subtract(_lastCheck)
            ' Handle files are reloaded once more than 1000 ms have passed since _lastCheck,
            ' whether or not anything is written afterwards.
            If Not (elapsed.TotalMilliseconds <= 1000) Then
                _lastCheck = CurrentTime()
                LoadHandleFiles()
            End If

            ' With no change, writing still goes ahead once more than 1000 ms have passed since
            ' _lastSave.
            If Not _changed Then
                elapsed = CurrentTime().Subtract(_lastSave)
                If elapsed.TotalMilliseconds <= 1000 Then
                    Exit Sub
                End If
            End If

            ' The flag is cleared before writing, so a failure in the writes below leaves it
            ' cleared.
            _changed = False

            writer = Nothing
            Try
                If GetListCount(_holdCodes) > 0 Then
                    ' Each code is written as one line in this list's own file; an empty list
                    ' opens no writer and leaves its file as it was.
                    writer = New StreamWriter(CStr(ConcatStrings(_basePath, GetResourceString(47374))))
                    For Each code In _holdCodes
                        WriteText(writer, ConcatStrings(IntToString(code), GetResourceString(24322)))
                    Next
                    ' This Throw always sends control to the Catch, which is where the writer is
                    ' closed and disposed; any error from closing is swallowed.
                    Throw New Exception(CStr(GetResourceString(24492)))
                End If
            Catch ex As Exception
                If writer IsNot Nothing Then
                    Try
                        CloseWriter(writer)
                        DisposeWriter(writer)
                    Catch ex2 As Exception
                    End Try
                End If
            End Try

            writer = Nothing
            Try
                If _despawnedHandles.Count > 0 Then
                    writer = New StreamWriter(CStr(ConcatStrings(_basePath, GetResourceString(47388))))
                    For Each code In _despawnedHandles
                        WriteText(writer, CStr(IntToString(code)) & CStr(GetResourceString(24322)))
                    Next
                    Throw New Exception(CStr(GetResourceString(24492)))
                End If
            Catch ex As Exception
                If writer IsNot Nothing Then
                    Try
                        CloseWriter(writer)
                        DisposeWriter(writer)
                    Catch ex2 As Exception
                    End Try
                End If
            End Try

            writer = Nothing
            Try
                If GetListCount(_pendingKeys) > 0 Then
                    ' The third file is filled from _pendingKeys and closed the same way, but it
                    ' is disposed through writer.Dispose directly.
                    writer = New StreamWriter(CStr(_basePath) & CStr(GetResourceString(47404)))
                    For Each code In _pendingKeys
                        WriteText(writer, ConcatStrings(IntToString(code), GetResourceString(24322)))
                    Next
                    Throw New Exception(Localization.StringTable.GetString(24492))
                End If
            Catch ex As Exception
                If writer IsNot Nothing Then
                    Try
                        CloseWriter(writer)
                        writer.Dispose()
                    Catch ex2 As Exception
                    End Try
                End If
            End Try

            writer = Nothing
        End Sub
    End Class

End Class
End Namespace
