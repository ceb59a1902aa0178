' Chooses and maintains the combat group's current target candidate for a ped session.
' RefreshCandidate runs a fixed sequence of steps. It swaps a ped for the vehicle it occupies and
' keeps the ped in LastCandidate, drops candidates that are too far away or dead, falls back to
' Anchor, and searches nearby when nothing valid remains. IsEligibleTarget rejects the anchor,
' blocked entities, and handles that the owning PedSession lists in _primaryCodes or _knownKeys,
' depending on IsActive and IsAvailable. The two private helpers scan nearby entities against
' those same handle sets.
Imports Audio
Imports GTA
Imports GTA.Math

Namespace Scripts2
Partial Public Class ScriptHost
    Partial Public Class PedSession
        Partial Public Class CombatGroup
            ''' <summary>
            ''' Always cast to PedSession wherever its handle sets are read, so an owner of any
            ''' other type makes those casts throw.
            ''' </summary>
            Private _owner As Object

            Public Target As Object

            ''' <summary>
            ''' Holds either a ped or the vehicle that ped occupies. When it holds the vehicle,
            ''' LastCandidate keeps the ped.
            ''' </summary>
            Public Candidate As Object

            Public LastCandidate As Object

            Public Anchor As Object

            ''' <summary>
            ''' Returns False if any check throws, after recording the error. So an entity that
            ''' cannot be inspected is never eligible.
            ''' </summary>
            Public Function IsEligibleTarget(o As Entity) As Boolean
                Try
                    If Me.IsUsableEntity(o) Then
                        ' When IsUsableEntity accepts o, it is treated as a vehicle and each
                        ' occupant faces the same rules as the entity itself. A vehicle carrying
                        ' the anchor or a blocked or listed ped is therefore rejected.
                        For Each occupant As Ped In NativeBridge.GetPedsInVehicle(DirectCast(o, Vehicle))
                            If NativeBridge.IsSameEntity(occupant, Me.Anchor) Then
                                Return False
                            End If
                            If NativeBridge.ContainsEntityHandle(Me.BlockedEntities, Me.GetHandle(occupant)) Then
                                Return False
                            End If
                            If Me.IsActive AndAlso DirectCast(Me._owner, PedSession)._primaryCodes.Contains(Me.GetHandle(occupant)) Then
                                Return False
                            End If
                            If Me.IsAvailable AndAlso DirectCast(Me._owner, PedSession)._knownKeys.Contains(Me.GetHandle(occupant)) Then
                                Return False
                            End If
                        Next
                    End If
                    If Me.IsSameEntity(o, Me.Anchor) Then
                        Return False
                    End If
                    If NativeBridge.ContainsEntityHandle(Me.BlockedEntities, Me.GetHandle(o)) Then
                        Return False
                    End If
                    If Me.IsActive AndAlso DirectCast(Me._owner, PedSession)._primaryCodes.Contains(o.Handle) Then
                        Return False
                    End If
                    If Me.IsAvailable AndAlso DirectCast(Me._owner, PedSession)._knownKeys.Contains(Me.GetHandle(o)) Then
                        Return False
                    End If
                Catch ex As Exception
                    Me.RecordError(ex)
                    Return False
                End Try
                ' Reached only when no rule rejected the entity.
                Return True
            End Function

            Public Sub RefreshCandidate(o As Boolean)
                Dim position As Vector3
                Me._isActive = o
                ' In active mode the anchor follows the player's current character on every
                ' refresh.
                If Me.IsActive Then
                    Me.Anchor = DirectCast(Me.GetPlayer(), Player).Character
                End If
                ' If EvaluatePeds fails, Candidate and LastCandidate keep their previous values.
                If Not Me.EvaluatePeds() Then
                    Return
                End If

                ' A candidate that is gone on foot but still has a valid current vehicle is
                ' replaced by that vehicle.
                If Me.IsEntityGone(Me.Candidate) Then
                    If Me.IsEntityValid(Me.GetCurrentVehicle(DirectCast(Me.Candidate, Ped))) Then
                        Me.LastCandidate = Me.Candidate
                        Me.Candidate = DirectCast(Me.Candidate, Ped).CurrentVehicle
                    End If
                End If

                If Not Me._isActive AndAlso Me.IsEntityValid(Me.Candidate) Then
                    position = DirectCast(Me.Candidate, Entity).Position
                    ' Either the candidate or Target can trigger the range drop. For example, a
                    ' candidate 150 units from the player with Target at 250 units still sets
                    ' tooFar.
                    Dim tooFar As Boolean = position.DistanceTo(Me.GetPlayerPosition()) > 200.0F
                    If Not tooFar Then
                        position = Me.GetPosition(Me.Target)
                        tooFar = Not (position.DistanceTo(Me.GetPlayerPosition()) <= 200.0F)
                    End If
                    If tooFar Then
                        ' In available mode the pair is kept when either of them is the player's
                        ' own character.
                        If Not Me.IsAvailable OrElse (Not NativeBridge.IsSameEntity(Me.Candidate, Me.GetCharacter(Me.GetPlayer())) AndAlso Not NativeBridge.IsSameEntity(Me.LastCandidate, Me.GetCharacter(Me.GetPlayer()))) Then
                            Me.Candidate = Nothing
                            Me.LastCandidate = Nothing
                        End If
                    End If
                End If

                ' With nothing valid left, the anchor becomes the candidate.
                If Not Me.IsEntityValid(Me.Candidate) Then
                    Me.Candidate = Me.Anchor
                    Me.LastCandidate = Nothing
                End If

                ' Only in inactive mode is a dead candidate cleared. Clearing it also resets
                ' _createdAt to the current time.
                If Me.IsEntityValid(Me.Candidate) AndAlso Not Me.IsAlive(Me.Candidate) AndAlso Not Me._isActive Then
                    Me.Candidate = Nothing
                    Me.LastCandidate = Nothing
                    Me._createdAt = Now
                End If

                ' A ped sitting in a vehicle is swapped for that vehicle, so targeting aims at the
                ' vehicle rather than the ped.
                If NativeBridge.IsPedEntity(Me.Candidate) AndAlso NativeBridge.IsEntityValid(Me.GetCurrentVehicle(DirectCast(Me.Candidate, Ped))) Then
                    Me.LastCandidate = Me.Candidate
                    Me.Candidate = Me.GetCurrentVehicle(DirectCast(Me.Candidate, Ped))
                End If

                ' The search runs only when neither IsActive nor IsAvailable holds. It first
                ' searches around the player's position, then falls back to the camera rotation
                ' with the two flags reversed.
                If Not Me.IsEntityValid(Me.Candidate) AndAlso Not Me.IsActive AndAlso Not Me.IsAvailable Then
                    Me.LastCandidate = Nothing
                    Me.Candidate = Me.FindTarget(Me.GetPlayerPosition(), 200.0, True, False)
                    If Not Me.IsEntityValid(Me.Candidate) Then
                        Me.Candidate = Me.FindTarget(NativeBridge.GetCameraRotation(), 200.0, False, True)
                    End If
                End If

                If NativeBridge.IsEntityValid(Me.Candidate) AndAlso Me.IsEntityValid(Me.LastCandidate) Then
                    ' If the remembered ped is no longer in the candidate vehicle, the candidate
                    ' reverts to that ped.
                    If Not NativeBridge.IsSameEntity(Me.GetCurrentVehicle(DirectCast(Me.LastCandidate, Ped)), Me.Candidate) Then
                        Me.Candidate = Me.LastCandidate
                        Me.LastCandidate = Nothing
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Exit For stops at the first match, so the list holds at most one ped. An exception
            ''' on one entity is swallowed and the scan moves on.
            ''' </summary>
            Private Function FindTrackedPeds() As List(Of Ped)
                Dim peds As New List(Of Ped)
                For Each entity As Entity In NativeBridge.GetNearbyEntities()
                    Try
                        If NativeBridge.IsEntityValid(entity) AndAlso NativeBridge.IsPedEntity(entity) AndAlso entity.IsAlive Then
                            ' AndAlso binds tighter than OrElse, so this reads as (IsActive and in
                            ' _primaryCodes) or (IsAvailable and in _knownKeys).
                            If Me.IsActive AndAlso DirectCast(Me._owner, PedSession)._primaryCodes.Contains(entity.Handle) OrElse Me.IsAvailable AndAlso DirectCast(Me._owner, PedSession)._knownKeys.Contains(entity.Handle) Then
                                peds.Add(DirectCast(entity, Ped))
                                Exit For
                            End If
                        End If
                    Catch
                    End Try
                Next
                Return peds
            End Function

            Private Function FindTrackedPedsByPriority() As List(Of Ped)
                Dim peds As New List(Of Ped)
                For Each entity As Entity In NativeBridge.GetNearbyEntities()
                    Try
                        If NativeBridge.IsEntityValid(entity) AndAlso NativeBridge.IsPedEntity(entity) AndAlso entity.IsAlive Then
                            ' Same scan as FindTrackedPeds with the pairing swapped: IsAvailable
                            ' checks _primaryCodes and IsActive checks _knownKeys.
                            If Me.IsAvailable AndAlso DirectCast(Me._owner, PedSession)._primaryCodes.Contains(entity.Handle) OrElse Me.IsActive AndAlso DirectCast(Me._owner, PedSession)._knownKeys.Contains(entity.Handle) Then
                                peds.Add(DirectCast(entity, Ped))
                                Exit For
                            End If
                        End If
                    Catch
                    End Try
                Next
                Return peds
            End Function

        End Class
    End Class
End Class
End Namespace
