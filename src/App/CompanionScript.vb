Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms

Namespace App
Partial Public Class CompanionScript
    Inherits Script

    Private Shared _logger As Object
    Private Shared _blipLabel As Object
    Private Shared _isActive As Boolean
    Private _hudHandle As Object
    Private _keyEnabled As Boolean
    Private _currentTarget As Object
    Private _activityTimer As Object
    Private _fallbackTarget As Object
    Private _isBusy As Boolean
    Private _anchor As Object
    Private Shared _allCompanions As List(Of PedState)
    Private Shared _activeCompanions As List(Of PedState)
    Private _probeEntity As Object
    Private Shared _spawnService As Object
    Private Shared _overlayState As CameraTarget.CarrierMode
    Private _currentJob As Object
    Private Shared _spawnedCompanions As List(Of PedState)
    Private _currentCcompanion As Object
    Private _companionTask As Object
    Private Shared _hud As Object

    Private Sub HandleTarget(ByVal o As PedOutfits.OutfitLibrary.OutfitEntry)
        Dim isSame As Boolean
        Dim needsFade As Boolean
        Dim model As Model

        ox()
        CType(_hud, Scripts2.ScriptHost.ActionSettings).ShowOverlay = True
        If oa(CType(_hud, Scripts2.ScriptHost.ActionSettings).RunTutorial(False, False, False)) Then
            Return
        End If

        oz(CType(oy(), Player).Character, False)
        If CBool(pb(pa(o, _logger, _activityTimer))) Then
            Return
        End If

        ' isSame must be worked out before _currentTarget is cleared below. Picking the active
        ' entry again, or passing Nothing, only reverts the current outfit, so the call acts as a
        ' toggle.
        isSame = _currentTarget Is o OrElse o Is Nothing
        needsFade = True

        If _currentTarget IsNot Nothing Then
            needsFade = False
            ' Fade out and wait before restoring the previous outfit, so the swap happens off
            ' screen. needsFade was cleared above, so the later fade-out is skipped; the screen is
            ' already dark.
            Audio.NativeBridge.FadeOut(True, 1000)
            pc(1000)
            Try
                pd(_currentCcompanion)
                CType(_currentTarget, PedOutfits.OutfitLibrary.OutfitEntry).RefreshPed(False, False)
                _currentTarget = Nothing
                _spawnedCompanions.Remove(CType(_currentCcompanion, PedState))
                _currentCcompanion = Nothing
                pe(CType(oy(), Player).Character, 200)
                pg(pf(oy()), 100)

            Catch ex As Exception
                Audio.NativeBridge.WriteLog(pj(nl(Localization.StringTable.fym(3082), ph(ex), Localization.StringTable.fym(3134)) & pi(ex)), True, False, True, "", 0)

            End Try

            ' A toggle-off ends here. Fade back in now, because the apply step below never runs.
            If isSame Then
                Audio.NativeBridge.FadeOut(False, 1000)
                Return
            End If

        ElseIf o Is Nothing Then
            Return

        End If

        model = o.ResolveModel(0)
        model.Request()

        If Not pk(o) Then
            If oa(pb(Audio.NativeBridge.DrawLabel(nl(LookupHandle(3142), o.ModelName, LookupHandle(3196)), DirectCast(_logger, String), True, DirectCast(LookupHandle(3370), String), True, 0.3, 0, 80))) Then
                CType(_activityTimer, Overlay.Menu).OpenedAt = Now
                Return
            End If

            ' OpenedAt is stamped on both the early return and the normal path.
            CType(_activityTimer, Overlay.Menu).OpenedAt = Now
        End If

        ' _currentTarget is set before the outfit is applied. A failure inside the Try below still
        ' leaves this entry as the current one.
        _currentTarget = o

        If needsFade Then
            Audio.NativeBridge.FadeOut(True, 500)
            pc(1000)
        End If

        Try
            Audio.NativeBridge.SetEntityVisibility(CType(oy(), Player).Character, True, True)
            pl(CType(pf(oy()), Entity).Position)
            o.ApplyOutfit(CType(pf(oy()), Ped), False, False, False)
            _currentCcompanion = New PedState(CType(pf(oy()), Ped), o)
            _spawnedCompanions.Add(CType(_currentCcompanion, PedState))
            CType(_currentCcompanion, PedState).Stage2 = CType(CType(pm(_companionTask), Audio.NativeBridge.FormationGroup.MenuCell).Id, Behavior)

        Catch ex As Exception
            Audio.NativeBridge.WriteLog(CStr(pn(nl(Localization.StringTable.fym(3378), ex.Message, LookupHandle(3134)), pi(ex))), True, False, True, "", 0)

        End Try

        ' This runs even when the apply step threw, so the screen never stays faded out after a
        ' failure.
        Audio.NativeBridge.FadeOut(False, 1000)
        CType(_activityTimer, Overlay.Menu).OpenedAt = Now

    End Sub

    Private Sub AnnounceTarget(ByVal o As PedOutfits.OutfitLibrary.OutfitEntry)
        pp(ne(LookupHandle(3428), o.Notes))
        RegisterTarget(o, False, False)

    End Sub

    Private Sub AnnounceRelease(ByVal o As PedOutfits.OutfitLibrary.OutfitEntry)
        pp(ne(LookupHandle(3454), o.Notes))
        RegisterTarget(o, True, False)

    End Sub

    Private Sub AnnounceRecall(ByVal o As PedOutfits.OutfitLibrary.OutfitEntry)
        pp(ne(LookupHandle(3482), o.Notes))
        RegisterTarget(o, False, True)

    End Sub

    Private Sub RegisterTarget(ByVal o As PedOutfits.OutfitLibrary.OutfitEntry, Optional ByVal isLeader As Boolean = False, Optional ByVal isBackup As Boolean = False)
        Dim item As CargoItem

        ' RegisterTarget does nothing while _isActive is False. It only shows a label and returns.
        If Not _isActive Then
            lp()
            Audio.NativeBridge.DrawLabel(LookupHandle(3512), DirectCast(_logger, String), False, Localization.StringTable.fym(3370), True, 0.3, 0, 80)
            Return
        End If

        CType(_hud, Scripts2.ScriptHost.ActionSettings).ShowOverlay = True
        If oa(CType(_hud, Scripts2.ScriptHost.ActionSettings).RunTutorial(False, False, False)) Then
            Return
        End If

        If oa(pb(pa(o, _logger, _activityTimer))) Then
            Return
        End If

        item = New CargoItem(o)
        If Not item.IsActive Then
            pp(String.Concat(DirectCast(LookupHandle(3780), String), DirectCast(_blipLabel, String), DirectCast(LookupHandle(3814), String)))
            Return
        End If

        ' Each role gets its own map marker colour: red for a leader, yellow for a backup, blue
        ' for a follower. Only the follower branch sets Leader to the player's ped and tracks the
        ' player.
        If isLeader Then
            item.CachedEntity = pf(oy())
            pq(item.ActiveVehicle, nl(LookupHandle(3612), _blipLabel, LookupHandle(3630)))
            pr(item.ActiveVehicle, BlipColor.Red)
            CType(item.Binding, PedState).IsRagdolled = True
            _activeCompanions.Add(CType(item.Binding, PedState))
            pp(LookupHandle(3636))
            ' Priority is the list count taken after the Add, so it is the companion's 1-based
            ' position. For example, the third companion added gets 3. Leaders and backups share
            ' _activeCompanions, so they share one numbering.
            item.Priority = CShort(ps(_activeCompanions))
            item.Target = CType(_fallbackTarget, Scripts2.ScriptHost.PedSession).TrackNewPed(CType(CType(item.Binding, PedState).Target, Ped))

        ElseIf isBackup Then
            pq(item.ActiveVehicle, nl(LookupHandle(3672), _blipLabel, LookupHandle(3630)))
            pr(item.ActiveVehicle, BlipColor.Yellow)
            CType(item.Binding, PedState).IsDead2 = True
            item.ThreatLevel = 30.0
            _activeCompanions.Add(CType(item.Binding, PedState))
            pp(LookupHandle(3692))
            item.Priority = CShort(ps(_activeCompanions))
            item.Target = pt(_fallbackTarget, CType(item.Binding, PedState).Target)

        Else
            item.Leader = pf(oy())
            pq(item.ActiveVehicle, String.Concat(DirectCast(LookupHandle(3730), String), DirectCast(_blipLabel, String), DirectCast(LookupHandle(3630), String)))
            CType(item.ActiveVehicle, Blip).Color = BlipColor.Blue
            CType(item.Binding, PedState).TrackEntity(CType(pf(oy()), Entity))
            CType(item.Binding, PedState).IsPaused2 = True
            _allCompanions.Add(CType(item.Binding, PedState))
            pp(LookupHandle(3746))
            ' Followers are numbered on their own through _allCompanions, separately from leaders
            ' and backups.
            item.Priority = CShort(_allCompanions.Count)
            item.Target = CType(_fallbackTarget, Scripts2.ScriptHost.PedSession).TrackPed(CType(CType(item.Binding, PedState).Target, Ped))

        End If

    End Sub

    Private Sub ClearOverlay()
        ' This flips _isActive on every call rather than only clearing it. A second call turns the
        ' mode back on.
        _isActive = Not _isActive
        pu(_hudHandle, LookupHandle(1004), Localization.StringTable.fym(1024), _isActive)

        If _currentJob IsNot Nothing AndAlso pv(_currentJob, False) Then
            CType(_currentJob, CameraTarget).ReleaseCarrier()
            pw(_currentJob)
            _currentJob = Nothing
        End If

    End Sub

    Private Sub OnKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' If either flag is set, the key is dropped completely. Neither _anchor nor lr sees it.
        If _keyEnabled Then
            Return
        End If

        If _isBusy Then
            Return
        End If

        If _anchor IsNot Nothing Then
            px(_anchor, e.KeyCode)
        End If

        lr(e.KeyCode)

    End Sub

    Private Sub SpawnGuards()
        Dim excluded As List(Of Integer)

        If Not oc() Then
            Return
        End If

        If oi(Keys.ControlKey) AndAlso oi(Keys.NumPad0) Then
            Dim model As Model = Nothing
            Dim peds As Ped() = World.GetNearbyPeds(py(), 500.0F)

            For Each ped As Ped In peds
                ' Errors from a single ped are swallowed, so one bad ped does not stop the scan of
                ' the rest.
                Try
                    If pz(ped) Then
                        ' Only a human ped whose model differs from the player's is copied. The
                        ' first match within 500 units wins.
                        If qa(ped).Hash <> qa(pf(oy())).Hash AndAlso qb(ped) AndAlso [Function].Call(Of Boolean)(Hash.IS_PED_HUMAN, ped) Then
                            model = qa(ped)
                            Exit For
                        End If
                    End If

                Catch

                End Try
            Next

            Dim guard As Ped = World.CreatePed(model, py())
            ' Give the new ped a moment to exist before checking it and setting its health.
            Script.Wait(100)

            If pz(guard) Then
                pe(guard, 1000)
                guard.Health = 1000
                Audio.NativeBridge.ShowDebugText(LookupHandle(3844), 1000)
            End If
        End If

        ' The list is empty, so no entity is excluded from the probe.
        excluded = New List(Of Integer)()
        _probeEntity = Audio.NativeBridge.FindClosestEntity(Nothing, 5.0, True, True, True, excluded, True, qc(), Audio.NativeBridge.GetCameraPosition(False), False, True, True, 200.0)

        If pz(_probeEntity) Then
            Audio.NativeBridge.DrawMarker(Localization.StringTable.fym(3880), qd(CType(_probeEntity, Entity).Position, Vector3.WorldDown), Nothing, Nothing, True, True, 0.3, 0, True)
        End If

        If _spawnService IsNot Nothing Then
            Audio.NativeBridge.ShowOverlay(Audio.NativeBridge.ControlId.Aim, False)
        End If

    End Sub

    Private Sub UpdateSpawner()
        If Not oc() Then
            Return
        End If

        ' The scan state is created once and then kept, because the field is Shared. SpawnGuards
        ' only suppresses the Aim control after this has run.
        If _spawnService Is Nothing Then
            _spawnService = New Audio.NativeBridge.ScanState()
        End If

        CType(_spawnService, Audio.NativeBridge.ScanState).ProcessInput()
        qe(_spawnService)

    End Sub

    Private Function GetOverlayText() As String
        Dim text As String

        Select Case _overlayState
            Case CameraTarget.CarrierMode.None
                text = DirectCast(LookupHandle(3958), String)
            Case CameraTarget.CarrierMode.Idle
                text = DirectCast(LookupHandle(3970), String)
            Case CameraTarget.CarrierMode.Approaching
                text = DirectCast(LookupHandle(4066), String)
            Case CameraTarget.CarrierMode.Lifting
                text = Localization.StringTable.fym(4016)
            Case CameraTarget.CarrierMode.Carrying
                text = DirectCast(LookupHandle(3988), String)
            Case CameraTarget.CarrierMode.Dancing
                text = DirectCast(LookupHandle(3886), String)
            Case CameraTarget.CarrierMode.Lowering
                text = DirectCast(LookupHandle(3932), String)
            Case CameraTarget.CarrierMode.Finished
                text = DirectCast(LookupHandle(3900), String)
            ' Any unlisted mode falls back to the same text as None.
            Case Else
                text = DirectCast(LookupHandle(3958), String)
        End Select

        Return text

    End Function

End Class
End Namespace
