' Chooses which ped a combat group should engage, and does so only when at least one second has
' passed since the last pass. A retained Candidate is kept while the group is engaged, or dropped
' after a timeout, which releases Target and marks the group finished. Otherwise entities near the
' player are gathered and a shortlist in PedsNearby is built in stages, each fallback used only
' when the previous stage left the list empty: tracked peds near Anchor or Target, then peds
' within 5 units, then scanned entities matched by ContainsEntry. Non-threat peds are preferred
' over threats, the list is sorted by distance and its first ped becomes Candidate, with a fight
' started against it when the group is not yet engaged.
Imports GTA
Imports GTA.Math

Namespace Scripts2
Partial Public Class ScriptHost
  Partial Public Class PedSession

    Partial Public Class CombatGroup

      ''' <summary>
      ''' Returns False only when throttled; every pass that runs returns True.
      ''' </summary>
      Private Function EvaluatePeds() As Boolean
            Dim position As Vector3
            Dim currentTime As DateTime = GetCurrentTime()
            Dim elapsed As TimeSpan = currentTime.Subtract(_createdAt)
            ' Throttle: 600 ms after the last pass this returns False with no state changed; at
            ' 1200 ms the pass runs and the next statement restarts the clock.
            If (elapsed.TotalMilliseconds < 1000) Then
                Return False
            End If
            _createdAt = GetCurrentTime()
            If Audio.NativeBridge.IsEntityValid(Candidate) Then
                Dim expired As Boolean = False
                ' Peds with MaxHealth below 300 get a shorter 10 s timeout, but only while the
                ' group is not engaged. For example, MaxHealth 200 with 12 s since _lastTime and
                ' _isActive False expires here, while MaxHealth 400 would wait until more than 30
                ' s have passed.
                If (CType(Candidate, Entity).MaxHealth < 300) Then
                    currentTime = GetCurrentTime()
                    elapsed = currentTime.Subtract(_lastTime)
                    If (elapsed.TotalMilliseconds > 10000 AndAlso Not _isActive) Then
                        expired = True
                    End If
                End If
                ' Any candidate, whatever its health or engagement, expires once more than 30 s
                ' have passed since _lastTime.
                If Not expired Then
                    currentTime = Now
                    elapsed = currentTime.Subtract(_lastTime)
                    If (elapsed.TotalMilliseconds > 30000) Then
                        expired = True
                    End If
                End If
                ' Expiry restarts the _lastTime clock, releases Target, clears Candidate and sets
                ' IsFinished. Evaluation then continues and may pick a new Candidate in this same
                ' pass.
                If expired Then
                    _lastTime = GetCurrentTime()
                    ReleaseEntity(Target)
                    Candidate = Nothing
                    IsFinished = True
                End If
                ' An engaged group keeps its still-valid Candidate and skips the rescan entirely.
                If (_isActive AndAlso IsEntityValid(Candidate)) Then
                    Return True
                End If
            End If

            ' Fills the native bridge's nearby-entity buffer from around the player's character
            ' within radius 100; the fallback scans below read it through GetNearbyEntities.
            Audio.NativeBridge.CollectNearbyEntities(GetCharacter(GetPlayer()), 100.0, True, True, 100, -1.0)
            Dim nearbyEntities As List(Of Entity) = Audio.NativeBridge.GetNearbyEntities()
            Audio.NativeBridge.SortEntitiesByDistance(nearbyEntities, GetPlayerPosition(), True)

            If IsActive Then
                ' Records Anchor's handle in the owner's _primaryCodes once, so the fallback scan
                ' below skips it.
                If (IsEntityValid(Anchor) AndAlso Not CType(_owner, PedSession)._primaryCodes.Contains(GetHandle(Anchor))) Then
                    CType(_owner, PedSession)._primaryCodes.Add(GetHandle(Anchor))
                End If
                ClearPeds(PedsNearby)
                Dim trackedPeds As New List(Of Ped)
                Dim closePeds As New List(Of Ped)
                trackedPeds.AddRange(FindTrackedPedsByPriority())
                PedsNearby.AddRange(trackedPeds)
                ' Iterates backwards so RemoveAt does not shift entries not yet visited. Living
                ' peds within 50 units of Anchor stay; every other ped is removed, and those
                ' within 5 units of Anchor are saved in closePeds as a last resort.
                For index As Integer = PedsNearby.Count - 1 To 0 Step -1
                    If IsAlive(PedsNearby(index)) Then
                        position = PedsNearby(index).Position
                        If (position.DistanceTo(GetPosition(Anchor)) <= 50) Then
                            Continue For
                        End If
                    End If
                    position = GetPosition(PedsNearby(index))
                    If (position.DistanceTo(GetPosition(Anchor)) < 5) Then
                        closePeds.Add(PedsNearby(index))
                    End If
                    PedsNearby.RemoveAt(index)
                Next
                ' If nothing survived near Anchor, the tracked peds are re-added and filtered
                ' against Target instead, dropping those more than 50 units away.
                If (CountPeds(PedsNearby) = 0) Then
                    PedsNearby.AddRange(trackedPeds)
                    For index As Integer = PedsNearby.Count - 1 To 0 Step -1
                        position = PedsNearby(index).Position
                        If (position.DistanceTo(GetPosition(Target)) > 50) Then
                            position = GetPosition(PedsNearby(index))
                            If (position.DistanceTo(GetPosition(Target)) < 5) Then
                                If Not Audio.NativeBridge.ContainsPedHandle(closePeds, PedsNearby(index).Handle) Then
                                    closePeds.Add(PedsNearby(index))
                                End If
                            End If
                            RemovePedAt(PedsNearby, index)
                        End If
                    Next
                End If
                ' closePeds is used only when the distance filters left the list empty.
                If (CountPeds(PedsNearby) = 0 AndAlso CountPeds(closePeds) > 0) Then
                    PedsNearby.AddRange(closePeds)
                End If
                ' Last fallback: scans the buffered nearby entities for living ones passing
                ' IsEntityGone whose handles are not in _primaryCodes. It first keeps those that
                ' ContainsEntry matches with Anchor and, only if none match, those matched with
                ' Target.
                If (PedsNearby.Count = 0) Then
                    ClearPeds(trackedPeds)
                    For Each nearbyEntity As Entity In Audio.NativeBridge.GetNearbyEntities()
                        If (IsEntityValid(nearbyEntity) AndAlso IsEntityGone(nearbyEntity) AndAlso IsAlive(nearbyEntity) AndAlso Not CType(_owner, PedSession)._primaryCodes.Contains(nearbyEntity.Handle)) Then
                            trackedPeds.Add(CType(nearbyEntity, Ped))
                        End If
                    Next
                    For Each trackedPed As Ped In trackedPeds
                        If ContainsEntry(Anchor, trackedPed) Then
                            PedsNearby.Add(trackedPed)
                        End If
                    Next
                    If (PedsNearby.Count = 0) Then
                        For Each trackedPed As Ped In trackedPeds
                            If ContainsEntry(Target, trackedPed) Then
                                PedsNearby.Add(trackedPed)
                            End If
                        Next
                    End If
                End If
                ' Non-threat peds are preferred; threats are used only when every remaining ped
                ' passes IsThreatTo.
                If (CountPeds(PedsNearby) > 0) Then
                    Dim threatPeds As New List(Of Ped)
                    Dim otherPeds As New List(Of Ped)
                    For Each nearbyPed As Ped In PedsNearby
                        If IsThreatTo(nearbyPed) Then
                            threatPeds.Add(nearbyPed)
                        Else
                            otherPeds.Add(nearbyPed)
                        End If
                    Next
                    ClearPeds(PedsNearby)
                    If (otherPeds.Count <> 0) Then
                        PedsNearby.AddRange(otherPeds)
                    Else
                        PedsNearby.AddRange(threatPeds)
                    End If
                    ' After sorting by distance to Anchor, the first entry becomes Candidate.
                    Audio.NativeBridge.SortPedsByDistance(PedsNearby, GetPosition(Anchor), True)
                    Candidate = PedsNearby(0)
                    ' A fight from Target's task against Candidate starts only when the group is
                    ' not yet engaged and Candidate is a valid ped.
                    If (Not _isActive AndAlso Audio.NativeBridge.IsEntityValid(Candidate) AndAlso Audio.NativeBridge.IsPedEntity(Candidate)) Then
                        StartFighting(GetTask(Target), CType(Candidate, Ped), 20000)
                    End If
                End If
            Else
                ' Without IsActive, the shortlist centres on Target and also includes the player's
                ' character, so the player can be chosen when close enough.
                ClearPeds(PedsNearby)
                Dim trackedPeds As New List(Of Ped)
                Dim closePeds As New List(Of Ped)
                trackedPeds.AddRange(FindTrackedPedsByPriority())
                PedsNearby.AddRange(trackedPeds)
                PedsNearby.Add(CType(GetCharacter(Game.Player), Ped))
                ' Scanning backwards, every ped more than 50 units from Target is removed.
                For index As Integer = CountPeds(PedsNearby) - 1 To 0 Step -1
                    position = GetPosition(PedsNearby(index))
                    If (position.DistanceTo(GetPosition(Target)) > 50) Then
                        position = PedsNearby(index).Position
                        If (position.DistanceTo(GetPosition(Target)) < 5) Then
                            closePeds.Add(PedsNearby(index))
                        End If
                        RemovePedAt(PedsNearby, index)
                    End If
                Next
                If (CountPeds(PedsNearby) = 0 AndAlso CountPeds(closePeds) > 0) Then
                    PedsNearby.AddRange(closePeds)
                End If
                ' When IsAvailable is set and both lists are empty, the living player character is
                ' added back even if the distance filter removed it.
                If (IsAvailable AndAlso CountPeds(PedsNearby) = 0 AndAlso CountPeds(closePeds) = 0 AndAlso CType(GetCharacter(GetPlayer()), Entity).IsAlive) Then
                    PedsNearby.Add(CType(GetCharacter(GetPlayer()), Ped))
                End If
                ' This fallback scan filters with IsPedEntity and the owner's _knownKeys rather
                ' than _primaryCodes, and matches only against Target.
                If (CountPeds(PedsNearby) = 0) Then
                    ClearPeds(trackedPeds)
                    For Each nearbyEntity As Entity In Audio.NativeBridge.GetNearbyEntities()
                        If (Audio.NativeBridge.IsEntityValid(nearbyEntity) AndAlso Audio.NativeBridge.IsPedEntity(nearbyEntity) AndAlso nearbyEntity.IsAlive AndAlso Not CType(_owner, PedSession)._knownKeys.Contains(nearbyEntity.Handle)) Then
                            trackedPeds.Add(CType(nearbyEntity, Ped))
                        End If
                    Next
                    For Each trackedPed As Ped In trackedPeds
                        If ContainsEntry(Target, trackedPed) Then
                            PedsNearby.Add(trackedPed)
                        End If
                    Next
                End If
                If (PedsNearby.Count > 0) Then
                    Dim threatPeds As New List(Of Ped)
                    Dim otherPeds As New List(Of Ped)
                    For Each nearbyPed As Ped In PedsNearby
                        If IsThreatTo(nearbyPed) Then
                            threatPeds.Add(nearbyPed)
                        Else
                            otherPeds.Add(nearbyPed)
                        End If
                    Next
                    ClearPeds(PedsNearby)
                    ' Same preference as above, non-threats first, but the result is sorted by
                    ' distance to Target.
                    If (CountPeds(otherPeds) = 0) Then
                        PedsNearby.AddRange(threatPeds)
                    Else
                        PedsNearby.AddRange(otherPeds)
                    End If
                    Audio.NativeBridge.SortPedsByDistance(PedsNearby, GetPosition(Target), True)
                    Candidate = PedsNearby(0)
                    ' Here the fight requires Candidate to pass IsEntityGone rather than
                    ' IsPedEntity.
                    If (Not _isActive AndAlso IsEntityValid(Candidate) AndAlso IsEntityGone(Candidate)) Then
                        StartFighting(CType(Target, Ped).Task, CType(Candidate, Ped), 20000)
                    End If
                End If
            End If
            ' True reports that a pass ran, whether or not a Candidate was found.
            Return True
        End Function

    End Class

  End Class
End Class
End Namespace
