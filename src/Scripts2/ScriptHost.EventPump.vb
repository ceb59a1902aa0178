' Tracks peds in two lists: PedEntry entries, added by TryRegisterPed and TryAddEntry, and
' PedGuard records, added by GetOrCreateRecord. Registration and record creation only happen while
' Flag is on, and Flag is read from an ini file when the pump is built. PruneRecords calls
' UpdateGuard on every record and removes the player's bone draw once the player is alive again
' after a death. Shutdown deletes each tracked non-player ped, calls RunCombatLoop on each record
' and then empties both lists. The many small Shared helpers take Object arguments and cast them,
' so a wrong type throws InvalidCastException.
Imports GTA

Namespace Scripts2

    Partial Public Class ScriptHost

        Partial Public Class ActionSettings

            Partial Public Class EventPump

                ''' <summary>
                ''' An entry's stage. New entries are Idle (0); TryAddEntry's entries are Partner
                ''' (7), the only category RunPedSequence tests that no code sets by name.
                ''' </summary>
                Public Enum PedCategory
                    Idle = 0
                    Linked = 1
                    Carrying = 2
                    Partner = 7
                End Enum

                ''' <summary>
                ''' Holds whether the player was dead at the previous PruneRecords call, so a change
                ''' from dead to alive can be detected.
                ''' </summary>
                Private _isPaused As Boolean
                ''' <summary>
                ''' Set when a bone draw was added for the player's own character handle;
                ''' PruneRecords clears it when it removes that draw.
                ''' </summary>
                Private _hasPlayerHandle As Boolean
                Private _pedEntries As List(Of PedEntry)
                Private _pedRecords As List(Of PedGuard)
                Public Flag As Boolean
                Public Context As Object
                ''' <summary>
                ''' Handles of peds that already have a PedGuard. No code here removes handles from
                ''' it, and Shutdown does not clear it, so each handle gets at most one record for
                ''' the life of this pump.
                ''' </summary>
                Private _pendingCodes As List(Of Integer)
                Private Shared _activeContext As Object

                ''' <summary>
                ''' Flag starts as last saved by TogglePolling, off when nothing was saved.
                ''' </summary>
                Public Sub New()
                    RefreshCache()
                    _pedEntries = New List(Of PedEntry)
                    _pedRecords = New List(Of PedGuard)
                    _pendingCodes = New List(Of Integer)
                    _eventHost = New App.Ini.IniFile("", "")
                    ' LookupValue returns the table string as Object, so DirectCast is needed to
                    ' pass it as the key.
                    Flag = _eventHost.ReadBool(DirectCast(LookupValue(3004), String), Localization.StringTable.GetString(1024), False, True)
                End Sub

                Public Sub PruneRecords()
                    Dim isDead As Boolean = CType(GetCharacter(Game.Player), Entity).IsDead
                    ' The draw is released only on a change from dead to alive. For example, if
                    ' the player is dead on one call, _isPaused becomes True; if the player is
                    ' alive on the next call, the draw is removed.
                    If _hasPlayerHandle AndAlso Not isDead AndAlso _isPaused Then
                        _hasPlayerHandle = False
                        ReleaseHandle(CType(GetCharacter(GetPlayer()), Entity).Handle)
                    End If
                    _isPaused = isDead
                    ' Walking from the end keeps every remaining index valid if an update removes
                    ' its own record from the list. Each failure is swallowed so that the
                    ' remaining guards still update.
                    For index As Integer = _pedRecords.Count - 1 To 0 Step -1
                        Try
                            ReleaseRecord(_pedRecords(index))
                        Catch ex As Exception
                        End Try
                    Next
                End Sub

                Public Sub Shutdown()
                    ' Entries are released before records. Release deletes each valid source ped
                    ' that is not the player's character, and any error is ignored so that the
                    ' loop reaches every entry.
                    For index As Integer = CountEntries(_pedEntries) - 1 To 0 Step -1
                        Try
                            ReleaseEntry(_pedEntries(index))
                        Catch ex As Exception
                        End Try
                    Next
                    ClearEntries(_pedEntries)
                    ' DisposeRecord runs RunCombatLoop on each guard before the list is emptied;
                    ' _pendingCodes is left as it is.
                    For index As Integer = CountRecords(_pedRecords) - 1 To 0 Step -1
                        Try
                            DisposeRecord(_pedRecords(index))
                        Catch ex As Exception
                        End Try
                    Next
                    ClearRecords(_pedRecords)
                End Sub

                ''' <summary>
                ''' Returns False when AddBoneDraw or the player lookup throws. A True result for
                ''' the player's own handle lets PruneRecords remove that draw after respawn.
                ''' </summary>
                Public Function TryTrackPlayerHandle(handle As Integer, valueA As Integer, valueB As Integer) As Boolean
                    Try
                        ActionSettings.AddBoneDraw(handle, valueA, valueB)
                        If handle = CType(GetCharacter(GetPlayer()), Entity).Handle Then
                            _hasPlayerHandle = True
                        End If
                        Return True
                    Catch ex As Exception
                        Return False
                    End Try
                End Function

                Public Sub ReleaseHandle(handle As Integer)
                    Try
                        ActionSettings.RemoveBoneDraw(handle)
                    Catch ex As Exception
                    End Try
                End Sub

                ''' <summary>
                ''' The check is strict, so with the default threshold a health of 150 counts as not
                ''' weak and 149 passes, provided the ped is human.
                ''' </summary>
                Private Function IsWeakHuman(ped As Ped, Optional threshold As Integer = 150) As Boolean
                    If GetHealth(ped) >= threshold Then
                        Return False
                    End If
                    Return ped.IsHuman
                End Function

                Public Function TryRegisterPed(ped As Ped, Optional target As Ped = Nothing, Optional force As Boolean = False, Optional threshold As Integer = 150) As Boolean
                    ' Cleared first so that every False return leaves Context as Nothing; only a
                    ' successful call sets it.
                    Context = Nothing
                    If Not Flag Then
                        Return False
                    End If
                    If Not IsWeakHuman(ped, threshold) Then
                        Return False
                    End If
                    Dim source As Ped = ped
                    If Not IsValidPed(source) Then
                        Return False
                    End If
                    Dim entry As PedEntry = FindEntry(source)
                    ' With force, a second entry for the same ped is appended while the old one
                    ' stays. FindEntry returns the first match, so later lookups still find the
                    ' older entry. Without force, an existing entry is reused and target is
                    ' ignored.
                    If entry Is Nothing OrElse force Then
                        entry = New PedEntry(source, Me)
                        entry.TargetPed = target
                        _pedEntries.Add(entry)
                    End If
                    ' Context receives RunPedSequence's result for the new or the reused entry.
                    Context = GetEntryValue(entry)
                    Return True
                End Function

                ''' <summary>
                ''' Unlike TryRegisterPed, this ignores Flag and the health check, leaves TargetPed
                ''' as Nothing and never replaces an existing entry.
                ''' </summary>
                Public Function TryAddEntry(ped As Ped) As Boolean
                    If HasEntry(ped) Then
                        Return False
                    End If
                    Dim entry As New PedEntry(ped, Me)
                    ' A category of 7 maps to Partner.
                    entry.Category = CType(7, PedCategory)
                    _pedEntries.Add(entry)
                    Return True
                End Function

                Public Function GetOrCreateRecord(ped As Ped) As PedGuard
                    If Not Flag Then
                        Return Nothing
                    End If
                    ' If the ped already has a guard, this returns Nothing rather than that guard,
                    ' so callers get a PedGuard only on the first request for a ped.
                    If _pendingCodes.Contains(GetHandle(ped)) Then
                        Return Nothing
                    End If
                    _pendingCodes.Add(ped.Handle)
                    Dim guard As New PedGuard(ped, Me)
                    _pedRecords.Add(guard)
                    Return guard
                End Function

                Public Function HasEntry(ped As Ped) As Boolean
                    Return FindEntry(ped) IsNot Nothing
                End Function

                ''' <summary>
                ''' Searches in insertion order and returns the first entry whose source ped
                ''' matches, or Nothing.
                ''' </summary>
                Private Function FindEntry(ped As Ped) As PedEntry
                    For Each entry As PedEntry In _pedEntries
                        If IsSameEntity(entry.SourcePed, ped) Then
                            Return entry
                        End If
                    Next
                    Return Nothing
                End Function

                ''' <summary>
                ''' A guard matches when the ped is either its leader ped or its main ped; the first
                ''' such guard in list order is returned.
                ''' </summary>
                Private Function FindRecord(ped As Ped) As PedGuard
                    For Each guard As PedGuard In _pedRecords
                        If Audio.NativeBridge.IsSameEntity(guard._leaderPed, ped) OrElse IsSameEntity(guard._mainPed, ped) Then
                            Return guard
                        End If
                    Next
                    Return Nothing
                End Function

                Friend Shared Sub RefreshCache()
                    k.Bootstrap.gbi()
                End Sub

                Friend Shared Function LookupValue(code As Integer) As Object
                    Return Localization.StringTable.GetString(code)
                End Function

                Friend Shared Function HasNoContext() As Boolean
                    Return _activeContext Is Nothing
                End Function

                Friend Shared Function GetContext() As EventPump
                    ' CType throws if _activeContext holds anything other than an EventPump;
                    ' HasNoContext lets callers test for Nothing first.
                    Return CType(_activeContext, EventPump)
                End Function

                Friend Shared Function GetCharacter(player As Object) As Object
                    Return CType(player, Player).Character
                End Function

                Friend Shared Function GetPlayer() As Object
                    Return Game.Player
                End Function

                Friend Shared Sub ReleaseRecord(record As Object)
                    CType(record, PedGuard).UpdateGuard()
                End Sub

                ''' <summary>
                ''' A Nothing argument casts to Nothing and the Count access then throws
                ''' NullReferenceException; the other list helpers behave the same way.
                ''' </summary>
                Friend Shared Function CountEntries(list As Object) As Integer
                    Return CType(list, List(Of PedEntry)).Count
                End Function

                Friend Shared Sub ReleaseEntry(entry As Object)
                    CType(entry, PedEntry).Release()
                End Sub

                Friend Shared Sub ClearEntries(list As Object)
                    CType(list, List(Of PedEntry)).Clear()
                End Sub

                Friend Shared Function CountRecords(list As Object) As Integer
                    Return CType(list, List(Of PedGuard)).Count
                End Function

                Friend Shared Sub DisposeRecord(record As Object)
                    CType(record, PedGuard).RunCombatLoop()
                End Sub

                Friend Shared Sub ClearRecords(list As Object)
                    CType(list, List(Of PedGuard)).Clear()
                End Sub

                Friend Shared Function GetHealth(entity As Object) As Integer
                    Return CType(entity, Entity).Health
                End Function

                Friend Shared Function IsValidPed(entity As Object) As Boolean
                    Return Audio.NativeBridge.IsEntityValid(entity)
                End Function

                Friend Shared Function GetEntryValue(entry As Object) As Object
                    Return CType(entry, PedEntry).RunPedSequence()
                End Function

                Friend Shared Function GetHandle(entity As Object) As Integer
                    Return CType(entity, Entity).Handle
                End Function

                Friend Shared Function IsSameEntity(first As Object, second As Object) As Boolean
                    Return Audio.NativeBridge.IsSameEntity(first, second)
                End Function

                Partial Friend Class PedEntry

                    ''' <summary>
                    ''' Stored as Object, so every use goes through the Object-typed helpers.
                    ''' </summary>
                    Public SourcePed As Object
                    Public Category As PedCategory
                    Private _owner As Object
                    Public TargetPed As Object
                    Friend Shared ActiveSequence As Object

                    ''' <summary>
                    ''' ResetSession runs before any field is set. New entries start in the Idle
                    ''' category with no target.
                    ''' </summary>
                    Public Sub New(ped As Ped, owner As EventPump)
                        ResetSession()
                        TargetPed = Nothing
                        SourcePed = ped
                        Category = CType(0, PedCategory)
                        _owner = owner
                    End Sub

                    Public Sub Release()
                        Try
                            ' The ped is deleted only when it is still valid and is not the local
                            ' player's character, so the player is never deleted. Any exception is
                            ' swallowed so that Shutdown's loop continues.
                            If IsValidEntity(SourcePed) Then
                                If Not IsSameEntity(SourcePed, GetPlayerCharacter(GetLocalPlayer())) Then
                                    DeleteEntity(SourcePed)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End Sub

                    ''' <summary>
                    ''' Mirrors TryTrackPlayerHandle but sets the flag on the owning pump through
                    ''' _owner, so that PruneRecords on that pump later removes the player's draw.
                    ''' </summary>
                    Private Function TryClaimOwnerHandle(handle As Integer, valueA As Integer, valueB As Integer) As Boolean
                        Try
                            ActionSettings.AddBoneDraw(handle, valueA, valueB)
                            If handle = GetEntityHandle(GetPlayerCharacter(GetLocalPlayer())) Then
                                CType(_owner, EventPump)._hasPlayerHandle = True
                            End If
                            Return True
                        Catch ex As Exception
                            Return False
                        End Try
                    End Function

                End Class

            End Class

        End Class

    End Class

End Namespace
