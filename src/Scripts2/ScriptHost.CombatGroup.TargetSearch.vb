' Chooses a combat target for a group and spreads a session's groups across targets.
' FindCombatTarget sorts nearby entities into ordinary candidates and threats. It then searches
' them in priority order and skips handles that the owning session lists for the group's state.
' RefreshGroups ranks the session's _pendingEvents and sets Candidate to the first target that no
' same-state peer already holds.
Imports GTA
Imports Audio

Namespace Scripts2
    Partial Public Class ScriptHost
        Partial Public Class PedSession
            Partial Public Class CombatGroup

                Private Function FindCombatTarget(ownerPed As Ped) As Ped
                    Dim nearby As New List(Of Entity)
                    Dim threats As New List(Of Entity)
                    nearby.AddRange(NativeBridge.GetNearbyEntities())
                    ' Walking backward means removing entry i leaves the indices still to visit
                    ' unchanged, and each entity's own Try lets a failing entity be skipped
                    ' without ending the scan.
                    For i As Integer = CountEntities(nearby) - 1 To 0 Step -1
                        Try
                            Dim ent As Entity = nearby(i)
                            If IsEntityValid(ent) Then
                                If IsAlive(ent) Then
                                    ' Gone entities that are not human peds are dropped, while
                                    ' threats are moved out of nearby so that only the final pass
                                    ' sees them.
                                    If IsEntityGone(ent) AndAlso Not IsHumanPed(CType(ent, Ped)) Then
                                        RemoveEntityAt(nearby, i)
                                    ElseIf IsThreatTo(ent) Then
                                        RemoveEntityAt(nearby, i)
                                        threats.Add(ent)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    Dim excluded As New List(Of Integer)
                    ' IsActive wins when both flags hold, so _knownKeys applies only to an
                    ' available group that is not active, and with neither flag nothing is
                    ' excluded.
                    If IsActive Then
                        excluded.AddRange(CType(_owner, PedSession)._primaryCodes)
                    ElseIf IsAvailable Then
                        excluded.AddRange(CType(_owner, PedSession)._knownKeys)
                    End If

                    ' The first pass returns the first valid, alive, non-excluded entity that
                    ' passes the native pair check or is a ped fighting ownerPed.
                    For Each ent As Entity In nearby
                        Try
                            If NativeBridge.IsEntityValid(ent) AndAlso Not excluded.Contains(GetHandle(ent)) AndAlso IsAlive(ent) Then
                                If NativeBridge.CheckEntityPair(ownerPed, ent, 1) Then
                                    Return CType(ent, Ped)
                                ElseIf NativeBridge.IsPedEntity(ent) AndAlso CType(ent, Ped).IsInCombatAgainst(ownerPed) Then
                                    Return CType(ent, Ped)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    ' Only active groups run this pass, which accepts gone entities only while the
                    ' player has a wanted level and IsValidTarget holds.
                    If IsActive Then
                        For Each ent As Entity In nearby
                            Try
                                If NativeBridge.IsEntityValid(ent) AndAlso Not excluded.Contains(GetHandle(ent)) AndAlso ent.IsAlive AndAlso IsEntityGone(ent) Then
                                    If Game.Player.WantedLevel > 0 AndAlso IsValidTarget(ent) Then
                                        Return CType(ent, Ped)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End If

                    ' Threats are the last resort, and returning Nothing means no entity qualified
                    ' in any pass.
                    For Each ent As Entity In threats
                        If IsEntityValid(ent) AndAlso Not excluded.Contains(ent.Handle) AndAlso IsAlive(ent) Then
                            Return CType(ent, Ped)
                        End If
                    Next
                    Return Nothing
                End Function

                Private Sub RefreshGroups()
                    ' With neither flag set, the group's Candidate stays unchanged.
                    If Not IsActive AndAlso Not IsAvailable Then
                        Return
                    End If

                    Dim linked As New List(Of CombatGroup)
                    For Each group As CombatGroup In CType(_owner, PedSession)._pendingEvents
                        If (IsActive AndAlso group.IsAvailable) OrElse (IsAvailable AndAlso group.IsActive) Then
                            linked.Add(group)
                        End If
                    Next
                    ' Groups in neither state are appended after the opposite-state ones, so the
                    ' linked(0) fallback prefers an opposite-state group.
                    For Each group As CombatGroup In CType(_owner, PedSession)._pendingEvents
                        If Not group.IsActive AndAlso Not group.IsAvailable Then
                            linked.Add(group)
                        End If
                    Next

                    ' Peers are the other groups that share at least one state with this group.
                    Dim peers As New List(Of CombatGroup)
                    For Each group As CombatGroup In CType(_owner, PedSession)._pendingEvents
                        If group IsNot Me Then
                            If (IsActive AndAlso group.IsActive) OrElse (IsAvailable AndAlso group.IsAvailable) Then
                                peers.Add(group)
                            End If
                        End If
                    Next

                    If CountGroups(linked) > 0 Then
                        Dim remaining As New List(Of CombatGroup)
                        remaining.AddRange(linked)
                        ' Each linked group whose Target is already some peer's Candidate is
                        ' dropped; for example, with linked A and B and a peer holding A's target,
                        ' Candidate becomes B's target, and if peers hold both targets the
                        ' fallback picks A's.
                        For Each group As CombatGroup In linked
                            Try
                                For Each peer As CombatGroup In peers
                                    If IsSameEntity(peer.Candidate, group.Target) Then
                                        remaining.Remove(group)
                                    End If
                                Next
                            Catch ex As Exception
                            End Try
                        Next
                        If remaining.Count = 0 Then
                            remaining.Add(linked(0))
                        End If
                        Candidate = remaining(0).Target
                    End If
                End Sub
            End Class
        End Class
    End Class
End Namespace
