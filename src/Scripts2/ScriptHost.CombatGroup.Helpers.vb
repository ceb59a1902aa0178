' Picks and screens entities around a combat group. FindTarget keeps a distance-sorted cache of
' nearby living peds, rebuilt at most about once a second, and returns the first whose own group,
' if it has one, is active or available. IsThreatTo checks whether a peer group in the same state
' is holding a given entity as its candidate while that entity's health is low. Both rely on the
' owning PedSession, reached through _owner, and on NativeBridge. The Shared members wrap game and
' list calls behind Object parameters, so each one casts and throws InvalidCastException when
' given the wrong type.
Imports GTA.Math
Imports GTA
Imports Audio

Namespace Scripts2

    Partial Public Class ScriptHost

        Partial Public Class PedSession

            Partial Public Class CombatGroup

                Private Function IsThreatTo(o As Entity) As Boolean
                    ' Collects peer groups from the owner's _pendingEvents that share this group's
                    ' state: both active, both available, or both neither. Because the tests form
                    ' an ElseIf chain, a group that is both active and available also takes peers
                    ' that are only available. For example, if this group is active and available
                    ' and a peer is available but not active, the first test fails and the second
                    ' adds the peer.
                    Dim groups As New List(Of CombatGroup)

                    For Each group As CombatGroup In CType(_owner, PedSession)._pendingEvents

                        If IsActive AndAlso group.IsActive Then
                            groups.Add(group)
                        ElseIf IsAvailable AndAlso group.IsAvailable Then
                            groups.Add(group)
                        ElseIf Not IsActive AndAlso Not IsAvailable Then
                            If Not group.IsActive AndAlso Not group.IsAvailable Then
                                groups.Add(group)
                            End If
                        End If

                    Next

                    ' Only peers other than Me count. A match needs the peer's Candidate to be o
                    ' and o's health to be below 500. An exception from one peer is swallowed and
                    ' the loop moves on, so a failing peer counts as no match.
                    For Each other As CombatGroup In groups

                        Try
                            If other IsNot Me Then
                                If NativeBridge.IsSameEntity(other.Candidate, o) Then
                                    If GetHealth(o) < 500 Then
                                        Return True
                                    End If
                                End If
                            End If

                        Catch ex As Exception
                        End Try

                    Next

                    Return False
                End Function

                Private Function FindTarget(center As Vector3, radius As Double, includePeds As Boolean, includeVehicles As Boolean) As Entity

                    Dim currentTime As DateTime = GetCurrentTime()

                    Dim elapsed As TimeSpan = currentTime.Subtract(_lastScan)

                    ' Rescans only when more than 1000 ms have passed since _lastScan; at exactly
                    ' 1000 ms or less the previous list is reused, even if center or radius
                    ' differ. For example, it scans at 0 ms, reuses the list at 600 ms and rescans
                    ' at 1200 ms.
                    If Not (elapsed.TotalMilliseconds <= 1000) Then

                        _lastScan = GetCurrentTime()

                        ClearEntities(_nearbyEntities)

                        ' The radius is narrowed from Double to Single for the search. The search
                        ' is centred on center, while the later sort uses Target's position.
                        Dim peds() As Ped = CType(FindNearbyPeds(center, CSng(radius)), Ped())

                        For index As Integer = 0 To peds.Length - 1

                            Dim ped As Entity = peds(index)

                            ' A ped is kept only if it is valid, is not Target, is not attached to
                            ' Target and is alive. An exception while checking one ped drops just
                            ' that ped.
                            Try

                                If IsEntityValid(ped) Then

                                    If Not NativeBridge.IsSameEntity(ped, Target) Then
                                        If Not IsAttachedEntity(ped, Target) Then
                                            If IsAlive(ped) Then
                                                _nearbyEntities.Add(ped)
                                            End If
                                        End If
                                    End If

                                End If

                            Catch ex As Exception
                            End Try

                        Next

                        ' The loop below returns the first qualifying entity in the order this
                        ' sort leaves the list, so the sort decides which match wins.
                        NativeBridge.SortEntitiesByDistance(_nearbyEntities, CType(Target, Entity).Position, True)

                    End If

                    For Each entity As Entity In _nearbyEntities

                        ' includePeds admits entries that NativeBridge reports as peds, and
                        ' includeVehicles admits entries IsUsableEntity accepts, which is
                        ' NativeBridge.IsVehicleEntity.
                        If (includePeds AndAlso NativeBridge.IsPedEntity(entity)) OrElse (includeVehicles AndAlso IsUsableEntity(entity)) Then

                            Dim group As CombatGroup = Nothing

                            ' IsEntityGone returns NativeBridge.IsPedEntity, so only peds are
                            ' looked up in the owner's groups. Other entities keep group Nothing
                            ' and are returned at once.
                            If IsEntityGone(entity) Then
                                group = CType(GetGroupFor(_owner, CType(entity, Ped)), CombatGroup)
                            End If

                            ' An entity is returned when it has no group or its group is active or
                            ' available. A ped whose group is neither is skipped and the search
                            ' goes on, ending with Nothing if nothing qualifies.
                            If group Is Nothing Then
                                Return entity
                            ElseIf group.IsActive Then
                                Return entity
                            ElseIf group.IsAvailable Then
                                Return entity
                            End If

                        End If

                    Next

                    Return Nothing

                End Function

                Friend Shared Sub Initialize()
                    k.Bootstrap.Initialize()
                End Sub

                Friend Shared Function IsCacheEmpty() As Boolean
                    Return _cachedGroup Is Nothing
                End Function

                ''' <summary>
                ''' Returns Nothing exactly when IsCacheEmpty is True, since casting Nothing yields
                ''' Nothing.
                ''' </summary>
                Friend Shared Function GetCached() As CombatGroup
                    Return CType(_cachedGroup, CombatGroup)
                End Function

                Friend Shared Function IsEntityValid(o As Object) As Boolean
                    Return NativeBridge.IsEntityValid(o)
                End Function

                Friend Shared Function IsUsableEntity(o As Object) As Boolean
                    Return NativeBridge.IsVehicleEntity(o)
                End Function

                Friend Shared Function GetHandle(o As Object) As Integer
                    Return CType(o, Entity).Handle
                End Function

                Friend Shared Function IsSameEntity(o As Object, other As Object) As Boolean
                    Return NativeBridge.IsSameEntity(o, other)
                End Function

                Friend Shared Function GetPlayer() As Object
                    Return Game.Player
                End Function

                Friend Shared Function IsEntityGone(o As Object) As Boolean
                    Return NativeBridge.IsPedEntity(o)
                End Function

                Friend Shared Function GetCurrentVehicle(o As Object) As Object
                    Return CType(o, Ped).CurrentVehicle
                End Function

                ''' <summary>
                ''' Returns NativeBridge.GetCameraRotation rather than an entity position.
                ''' </summary>
                Friend Shared Function GetPlayerPosition() As Vector3
                    Return NativeBridge.GetCameraRotation()
                End Function

                Friend Shared Function GetPosition(o As Object) As Vector3
                    Return CType(o, Entity).Position
                End Function

                Friend Shared Function GetCharacter(o As Object) As Object
                    Return CType(o, Player).Character
                End Function

                Friend Shared Function IsAlive(o As Object) As Boolean
                    Return CType(o, Entity).IsAlive
                End Function

                Friend Shared Function GetCurrentTime() As DateTime
                    Return Now
                End Function

                Friend Shared Sub ReleaseEntity(o As Object)
                    NativeBridge.ClearEntityEffect(o)
                End Sub

                Friend Shared Sub ClearPeds(o As Object)
                    CType(o, List(Of Ped)).Clear()
                End Sub

                Friend Shared Function CountPeds(o As Object) As Integer
                    Return CType(o, List(Of Ped)).Count
                End Function

                Friend Shared Sub RemovePedAt(o As Object, index As Integer)
                    CType(o, List(Of Ped)).RemoveAt(index)
                End Sub

                ''' <summary>
                ''' Returns NativeBridge.IsHostileTo for the pair; no list is searched.
                ''' </summary>
                Friend Shared Function ContainsEntry(o As Object, other As Object) As Boolean
                    Return NativeBridge.IsHostileTo(o, other)
                End Function

                Friend Shared Function GetTask(o As Object) As Object
                    Return CType(o, Ped).Task
                End Function

                ''' <summary>
                ''' o must be a Tasks object, such as GetTask returns, and opponent a Ped; duration
                ''' passes straight to FightAgainst.
                ''' </summary>
                Friend Shared Sub StartFighting(o As Object, opponent As Object, duration As Integer)
                    CType(o, Tasks).FightAgainst(CType(opponent, Ped), duration)
                End Sub

                Friend Shared Function CountGroups(o As Object) As Integer
                    Return CType(o, List(Of CombatGroup)).Count
                End Function

                Friend Shared Function CountEntities(o As Object) As Integer
                    Return CType(o, List(Of Entity)).Count
                End Function

                Friend Shared Function IsHumanPed(o As Object) As Boolean
                    Return CType(o, Ped).IsHuman
                End Function

                Friend Shared Sub RemoveEntityAt(o As Object, index As Integer)
                    CType(o, List(Of Entity)).RemoveAt(index)
                End Sub

                ''' <summary>
                ''' Loads ex into the VB Err object; ClearError clears it again.
                ''' </summary>
                Friend Shared Sub RecordError(ex As Object)
                    Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(DirectCast(ex, Exception))
                End Sub

                Friend Shared Sub ClearError()
                    Err.Clear()
                End Sub

                ''' <summary>
                ''' Returns NativeBridge.IsPedDisabled for o.
                ''' </summary>
                Friend Shared Function IsValidTarget(o As Object) As Boolean
                    Return NativeBridge.IsPedDisabled(o)
                End Function

                Friend Shared Function GetHealth(o As Object) As Integer
                    Return CType(o, Entity).Health
                End Function

                Friend Shared Sub ClearEntities(o As Object)
                    CType(o, List(Of Entity)).Clear()
                End Sub

                ''' <summary>
                ''' Returns the ped array typed as Object; FindTarget casts it back to Ped().
                ''' </summary>
                Friend Shared Function FindNearbyPeds(o As Vector3, radius As Single) As Object
                    Return World.GetNearbyPeds(o, radius)
                End Function

                Friend Shared Function IsAttachedEntity(o As Object, other As Object) As Boolean
                    Return CType(o, Entity).IsAttachedTo(CType(other, Entity))
                End Function

                ''' <summary>
                ''' Casts o to PedSession and ped to Ped, then returns that session's FindEntry
                ''' result, which FindTarget treats as the ped's CombatGroup or Nothing.
                ''' </summary>
                Friend Shared Function GetGroupFor(o As Object, ped As Object) As Object
                    Return CType(o, PedSession).FindEntry(CType(ped, Ped))
                End Function

            End Class
        End Class

        Private Delegate Sub PlaybackCallback()

    End Class
End Namespace
