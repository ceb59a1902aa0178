Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms
Imports NAudio.Wave
Imports DirectShowLib
Imports Audio

Imports NativeWrappers = Audio.NativeBridge.NativeWrappers
Imports OverlayMenu = Overlay.Menu
Imports MenuPage = Overlay.Menu.MenuPage
Imports ActionSettings = Scripts2.ScriptHost.ActionSettings

Namespace App
    Partial Public Class CompanionScript
        Inherits Script

        Public Shared Context As Object
        Private _step As Short
        Private _hasSettings As Boolean
        Private _secondaryTarget As Object
        Private Shared _handles As List(Of NativeWrappers)
        Private Shared _pending As Object
        Friend _source As Object
        Private _fallbackSource As Object
        Private _isSuspended As Boolean
        Private _isAiming As Boolean
        Private _isWaiting As Boolean
        Private _condition As Object
        Private _conditionData As Object
        Private _targetData As Object
        Private _isLimited As Boolean
        Private Shared _tickCount As Short
        Private Shared _isOnline As Boolean
        Private _wasDead As Boolean
        Private _hasPendingRequest As Boolean
        Private _isArmed As Boolean
        Friend Shared _keepHealth As Boolean
        Private _startTime As DateTime
        Private _timeoutSeconds As Short
        Private Shared _hasFailed As Boolean
        Private _isRetrying As Boolean
        Private _isBusy2 As Boolean
        Private _lastResult As Boolean
        Private _previousPosition As Vector3
        Private _targetPosition As Vector3
        Private Shared _markers As List(Of CargoItem)

        Private Sub OnTick(sender As Object, e As EventArgs)
            If Not CanTick() Then
                Return
            End If

            ' _tickCount advances by _step, not by 1, so this fires only when the sum lands
            ' exactly on a multiple of 100. With _step = 30 that happens at 300, 600 and 900, so
            ' three times per wrap.
            If _tickCount Mod 100 = 0 Then
                If [Function].Call(Of Integer)(CType(5170871713518273099UL, Hash), CType(PedArgument(GetCharacter(Game.Player)), InputArgument)) = 0 Then
                    _previousPosition = GetPosition(GetCharacter(GetPlayer()))
                    ' The zero vector marks an unset target, and the check below relies on it.
                    _targetPosition = New Vector3()
                ElseIf AreEqual(_targetPosition, New Vector3()) Then
                    _targetPosition = GetPosition(GetCharacter(GetPlayer()))
                End If
            End If

            UpdateState()
            UpdateWorld()
            UpdateInput()
            ProcessItem(Context)
            ProcessItem(ReadHandleName(_source))
            If _hasSettings Then
                If _activityTimer IsNot Nothing Then
                    ProcessItem(_activityTimer)
                End If
                If _secondaryTarget IsNot Nothing Then
                    ProcessItem(_secondaryTarget)
                End If
            End If
            UpdateCamera()
            ' This is assigned before the early return so the overlay flag stays current even
            ' while inactive.
            DirectCast(_hud, ActionSettings).ShowOverlay = ShouldSkip()
            ' Returning here also skips the increment of _tickCount at the end. A value that is a
            ' multiple of 100 then re-runs the check above on every tick.
            If Not _isActive OrElse CBool(DirectCast(_hud, ActionSettings).RunTutorial(False, False, False)) Then
                Return
            End If

            Dim aimPressed As Boolean = [Function].Call(Of Boolean)(CType(4074147724792802446UL, Hash), CType(PlayerArgument(GetPlayer()), InputArgument), CType(IntArgument(0), InputArgument))

            If _isBusy2 Then
                If (Not IsPedBusy(GetCharacter(GetPlayer())) AndAlso _isSuspended) OrElse (aimPressed AndAlso _isAiming) Then
                    _isBusy2 = False
                    If _currentJob Is Nothing OrElse Not IsJobActive(_currentJob, False) Then
                        ResetJob()
                    End If
                End If
            End If

            If CBool(GetTargetFlag(_targetData)) AndAlso NativeBridge.IsKeyDown(Keys.ControlKey) Then
                If _isWaiting Then
                    Dim playerPosition As Vector3 = DirectCast(GetCharacter(GetPlayer()), Entity).Position
                    ' This default is replaced only by the first nearby ped whose weapon is
                    ' outside the four excluded groups.
                    Dim aimPosition As Vector3 = playerPosition.Around(1.0F)
                    Dim weaponHash As Integer = GetHashKey(LookupHandle(4102))
                    RequestWeaponAsset(weaponHash)
                    Dim nearbyPeds As Ped() = DirectCast(GetNearbyPeds(GetPosition(DirectCast(GetPlayer(), Player).Character), 10.0F), Ped())
                    For Each ped As Ped In nearbyPeds
                        ' A failure on one ped is ignored so the remaining peds are still checked.
                        Try
                            If EntityExists(ped) Then
                                If GetWeaponGroup(GetCurrentWeapon(GetWeapons(ped))) <> CType(2685387236UI, WeaponGroup) AndAlso
                                   DirectCast(GetCurrentWeapon(ped.Weapons), Weapon).Group <> CType(1548507267UI, WeaponGroup) AndAlso
                                   GetWeaponGroup(GetCurrentWeapon(GetWeapons(ped))) <> CType(3566412244UI, WeaponGroup) AndAlso
                                   GetWeaponGroup(GetCurrentWeapon(GetWeapons(ped))) <> CType(1595662460UI, WeaponGroup) Then
                                    ' This is the point 0.5 units from the player toward the ped's
                                    ' right hand. With the hand 4 units east, it is 0.5 units
                                    ' east.
                                    aimPosition = Add(GetPosition(GetCharacter(GetPlayer())), Normalize(Subtract(GetBonePosition(ped, Bone.SKEL_R_Hand), GetPosition(GetCharacter(GetPlayer())))) * 0.5F)
                                    weaponHash = CInt(GetWeaponHash(GetCurrentWeapon(GetWeapons(ped))))
                                    Exit For
                                End If
                            End If
                        Catch
                        End Try
                    Next
                    ' Health is doubled here, so 150 health is passed as 300.
                    NativeBridge.DrawMarker(aimPosition, GetBonePosition(GetCharacter(GetPlayer()), Bone.SKEL_Spine3), Nothing, DirectCast(GetPlayer(), Player).Character.Health * 2, 1000.0, weaponHash, True, True, True, True)
                    NativeBridge.HandleBonePed(GetCharacter(GetPlayer()), GetHealth(GetCharacter(Game.Player)) * 2, Nothing, False)
                End If

                ' An active job is released and disposed. With no active job, the job is reset
                ' instead.
                If _currentJob IsNot Nothing AndAlso IsJobActive(_currentJob, False) Then
                    DirectCast(_currentJob, CameraTarget).ReleaseCarrier()
                    DisposeJob(_currentJob)
                    _currentJob = Nothing
                Else
                    ResetJob()
                End If
            End If

            If _currentJob IsNot Nothing Then
                Try
                    ' A failure is ignored and the job stays set, so it is retried on the next
                    ' tick.
                    UpdateJob(_currentJob)
                Catch ex As Exception
                End Try
            End If

            UpdateFallback(_fallbackTarget)
            ' This is the increment added to _tickCount at the end of the tick.
            _step = CShort(NativeBridge.ReadStateValue(Interval))
            UpdateSpawner()
            SpawnGuards()
            UpdateAnchor(_anchor, HasTarget())
            RefreshSource(_fallbackSource)
            _isOnline = NativeBridge.IsInputEnabled()
            If _isOnline Then
                If IsConfirmPressed() Then
                    OnConfirm()
                ElseIf IsCancelPressed() Then
                    PressKey(Keys.Return)
                End If
            End If
            ' NativeBridge's per-frame engine; ReleaseTrackedPeds is one of its steps.
            NativeBridge.ReleaseAll()
            NativeBridge.ReleaseAudioClips()

            If _tickCount Mod 100 = 0 AndAlso _isLimited AndAlso CountOf(_spawnedCompanions) > 0 Then
                UpdateCompanions()
            End If

            If DirectCast(_hud, ActionSettings).ShowOverlay Then
                DrawOverlay(_hud)
            End If

            ' Iterating backwards keeps the unvisited indices valid when RemoveCompanion drops
            ' entry i.
            For i As Integer = CountOf(_spawnedCompanions) - 1 To 0 Step -1
                Try
                    UpdateCompanion(_spawnedCompanions(i))
                Catch ex As Exception
                    ' A companion that throws is logged and removed, so it cannot fail on every
                    ' tick.
                    NativeBridge.WriteLog(ToLogText(AppendMessage(BuildMessage(_logger, LookupHandle(4132)), GetErrorText(ex))), True, True, True, "", 0)
                    RemoveCompanion(_spawnedCompanions, i)
                End Try
            Next

            Try
                If _currentCcompanion IsNot Nothing OrElse CountOf(_spawnedCompanions) > 0 Then
                    If Not _hasFailed Then
                        ' This check runs only while a companion exists or is being handled. If
                        ' the current menu page has no child with that name, _hasFailed is set.
                        ' Nothing in this method resets it, so it happens at most once.
                        ' Random.Next excludes its upper bound, so the timeout is 45 to 199
                        ' seconds.
                        If DirectCast(DirectCast(Context, OverlayMenu)._currentPage, MenuPage).FindChildByName(DirectCast(LookupHandle(4202), String)) Is Nothing Then
                            _hasFailed = True
                            _isRetrying = True
                            _timeoutSeconds = CShort(DirectCast(_random, Random).Next(45, 200))
                        End If
                    End If
                End If
            Catch
            End Try

            Dim isDead As Boolean = DirectCast(GetCharacter(GetPlayer()), Entity).IsDead
            ' This detects the dead-to-alive change. _wasDead is updated only further down, after
            ' this block.
            If _wasDead AndAlso Not isDead Then
                If _currentCcompanion IsNot Nothing Then
                    HandleTarget(Nothing)
                End If
                If _hasPendingRequest Then
                    UpdateTargets(True)
                End If
                If _isArmed Then
                    CullDeadTargets(True)
                End If
                _isBusy2 = True
                If _currentJob IsNot Nothing Then
                    DirectCast(_currentJob, CameraTarget).ReleaseCarrier()
                    DirectCast(_currentJob, CameraTarget).ReleaseEntities()
                    _currentJob = Nothing
                    ' The time scale is restored because the dropped job may have changed it.
                    Game.TimeScale = 1.0F
                End If
            End If

            ' This handles the aim input being released: pressed on the previous tick and not on
            ' this one.
            If _lastResult AndAlso Not aimPressed Then
                _isBusy2 = True
                If _currentJob IsNot Nothing Then
                    StopJob(_currentJob)
                    DisposeJob(_currentJob)
                    _currentJob = Nothing
                    SetTimeScale(1.0F)
                End If
            End If
            ' This must stay after the check above, which needs the previous tick's value.
            _lastResult = aimPressed

            If _hasFailed Then
                If _isRetrying Then
                    ' The timeout clock starts only after one of the two conditions first holds.
                    ' Until then _startTime is not set.
                    If CBool(CheckCondition(_conditionData)) OrElse CBool(CheckCondition(_condition)) Then
                        _isRetrying = False
                        _startTime = Now
                    End If
                Else
                    Dim currentTime As DateTime = Now
                    Dim elapsed As TimeSpan = currentTime.Subtract(_startTime)
                    ' Once the timeout has passed, this runs on every tick. Entities already
                    ' attached to the player are skipped, so each entity is attached only once,
                    ' 250 units above the player.
                    If elapsed.TotalSeconds > _timeoutSeconds Then
                        Dim entities As Entity() = DirectCast(GetNearbyEntities(GetSearchOrigin(), 10000.0F), Entity())
                        For Each item As Entity In entities
                            Try
                                If EntityExists(item) AndAlso Not IsAttachedTo(item, GetCharacter(GetPlayer())) Then
                                    AttachEntity(item, GetCharacter(GetPlayer()), 0, New Vector3(0.0F, 0.0F, 250.0F), GetAttachRotation())
                                End If
                            Catch
                            End Try
                        Next
                    End If
                End If
            End If

            ' This must stay after the revival check.
            _wasDead = isDead

            For i As Integer = _markers.Count - 1 To 0 Step -1
                Try
                    ResetRig(_markers(i))
                Catch ex As Exception
                End Try
            Next

            NativeBridge.UpdateAll(_handles)
            RunDelayedTask(_pending)
            _tickCount += _step
            ' Wrapping keeps the Short counter well below its 32767 limit.
            If _tickCount > 1000 Then
                _tickCount = 0
            End If
        End Sub

        ''' <summary>
        ''' OnTick runs only for the instance the constructor registered.
        ''' </summary>
        Private Function CanTick() As Boolean
            Return Not IsNotRunning()
        End Function

        Friend Shared Function GetPlayer() As Object
            Return Game.Player
        End Function

        Friend Shared Function GetCharacter(player As Object) As Object
            Return GetPlayerCharacter(player)
        End Function

        Friend Shared Function AreEqual(first As Vector3, second As Vector3) As Boolean
            Return VectorEquals(first, second)
        End Function

        Friend Shared Function PedArgument(ped As Object) As Object
            Return CType(DirectCast(ped, Ped), InputArgument)
        End Function

        Friend Shared Function PlayerArgument(player As Object) As Object
            Return CType(DirectCast(player, Player), InputArgument)
        End Function

        Friend Shared Function IntArgument(value As Integer) As Object
            Return CType(value, InputArgument)
        End Function

        ''' <summary>
        ''' The three per-frame passes that OnTick runs before the menus: the behaviour taken from
        ''' the selection wheel, the aim reticle and the player's own controls. The reticle reads
        ''' the current companion, so it is drawn only while there is one.
        ''' </summary>
        Private Sub UpdateState()
            RefreshTargetLink()
        End Sub

        Private Sub UpdateWorld()
            If HasTarget() Then
                DrawMarker()
            End If
        End Sub

        Private Sub UpdateInput()
            RefreshPlayerState()
        End Sub

        Friend Shared Sub ProcessItem(menu As Object)
            DirectCast(menu, OverlayMenu).DrawMenu()
        End Sub

        Friend Shared Function IsPedBusy(ped As Object) As Boolean
            Return DirectCast(ped, Ped).IsRagdoll
        End Function

        Friend Shared Function IsJobActive(job As Object, strict As Boolean) As Boolean
            Return DirectCast(job, CameraTarget).CheckReady(strict)
        End Function

        ''' <summary>
        ''' Creates the carrier in the chosen mode if there is none, then places it at the player.
        ''' </summary>
        Private Sub ResetJob()
            Dim position As Vector3 = GetPosition(GetCharacter(GetPlayer()))
            If _currentJob Is Nothing Then
                _currentJob = New CameraTarget(_overlayState, position)
            End If
            DirectCast(_currentJob, CameraTarget).UpdatePosition(position)
        End Sub

        Friend Shared Sub UpdateJob(job As Object)
            DirectCast(job, CameraTarget).RunSequence()
        End Sub

        Friend Shared Sub StopJob(job As Object)
            DirectCast(job, CameraTarget).ReleaseCarrier()
        End Sub

        Friend Shared Sub DisposeJob(job As Object)
            DirectCast(job, CameraTarget).ReleaseEntities()
        End Sub

        Friend Shared Function GetTargetFlag(binding As Object) As Object
            Return DirectCast(binding, NativeBridge.ReportDocument.ReportItem).CheckPrimaryReady()
        End Function

        Friend Shared Function GetHashKey(text As Object) As Integer
            Return [Function].Call(Of Integer)(Hash.GET_HASH_KEY, CStr(text))
        End Function

        ''' <summary>
        ''' REQUEST_WEAPON_ASSET, so the weapon's bullet can be fired.
        ''' </summary>
        Friend Shared Sub RequestWeaponAsset(weaponHash As Integer)
            [Function].Call(CType(&H5443438F033E29C3UL, Hash), weaponHash, 31, 0)
        End Sub

        Friend Shared Function GetNearbyPeds(position As Vector3, radius As Single) As Object
            Return World.GetNearbyPeds(position, radius)
        End Function

        Friend Shared Function EntityExists(entity As Object) As Boolean
            Return NativeBridge.IsEntityValid(entity)
        End Function

        Friend Shared Function GetWeapons(ped As Object) As Object
            Return DirectCast(ped, Ped).Weapons
        End Function

        Friend Shared Function GetCurrentWeapon(weapons As Object) As Object
            Return DirectCast(weapons, WeaponCollection).Current
        End Function

        Friend Shared Function GetWeaponGroup(weapon As Object) As WeaponGroup
            Return DirectCast(weapon, Weapon).Group
        End Function

        Friend Shared Function GetWeaponHash(weapon As Object) As WeaponHash
            Return DirectCast(weapon, Weapon).Hash
        End Function

        Friend Shared Function Add(first As Vector3, second As Vector3) As Vector3
            Return AddVector(first, second)
        End Function

        Friend Shared Function Subtract(first As Vector3, second As Vector3) As Vector3
            Return SubtractVector(first, second)
        End Function

        Friend Shared Function Normalize(vector As Vector3) As Vector3
            Return NormalizeVector(vector)
        End Function

        Friend Shared Function GetBonePosition(ped As Object, bone As Bone) As Vector3
            Return DirectCast(ped, Ped).GetBoneCoord(bone)
        End Function

        Friend Shared Function GetHealth(entity As Object) As Integer
            Return DirectCast(entity, Entity).Health
        End Function

        Friend Shared Sub UpdateFallback(session As Object)
            DirectCast(session, Scripts2.ScriptHost.PedSession).WriteReports()
        End Sub

        Friend Shared Sub UpdateAnchor(anchor As Object, active As Boolean)
            DirectCast(anchor, NativeBridge.ReportDocument).Run(active)
        End Sub

        Friend Shared Sub RefreshSource(source As Object)
            DirectCast(source, ActionSettings.EventPump).PruneRecords()
        End Sub

        ''' <summary>
        ''' With a gamepad the accept and cancel buttons stand in for keys.
        ''' </summary>
        Friend Shared Function IsConfirmPressed() As Boolean
            Return NativeBridge.CheckOverlayFlag(NativeBridge.ControlId.FrontendAccept, False)
        End Function

        Friend Shared Function IsCancelPressed() As Boolean
            Return NativeBridge.CheckOverlayFlag(NativeBridge.ControlId.FrontendCancel, False)
        End Function

        Private Sub OnConfirm()
            PressKey(Keys.Return)
        End Sub

        Private Sub PressKey(key As Keys)
            OnKeyDown(Me, New KeyEventArgs(key))
        End Sub

        Friend Shared Function CountOf(list As Object) As Integer
            Return DirectCast(list, ICollection).Count
        End Function

        ''' <summary>
        ''' OnTick's periodic pass over the companions while _isLimited is set. Nothing in the code
        ''' says what it does, so it does nothing.
        ''' </summary>
        Private Sub UpdateCompanions()
        End Sub

        ''' <summary>
        ''' The per-frame update of one PedState, then its grab-and-throw controller's tick.
        ''' </summary>
        Friend Shared Sub UpdateCompanion(companion As Object)
            DirectCast(companion, PedState).UpdateSpeed()
            DirectCast(DirectCast(companion, PedState).Target2, Scripts.PedInteraction).RunMainLoop()
        End Sub

        Friend Shared Sub RemoveCompanion(list As Object, index As Integer)
            DirectCast(list, IList).RemoveAt(index)
        End Sub

        Friend Shared Sub DrawOverlay(hud As Object)
            DirectCast(hud, ActionSettings).RunTutorial()
        End Sub

        Friend Shared Function BuildMessage(first As Object, second As Object) As Object
            Return ConcatStrings(first, second)
        End Function

        Friend Shared Function AppendMessage(first As Object, second As Object) As Object
            Return ConcatStrings(first, second)
        End Function

        Friend Shared Function GetErrorText(ex As Object) As Object
            Return DirectCast(ex, Exception).Message
        End Function

        Friend Shared Function ToLogText(text As Object) As Object
            Return CStr(text)
        End Function

        Friend Shared Function CheckCondition(binding As Object) As Object
            Return GetTargetFlag(binding)
        End Function

        Friend Shared Function GetNearbyEntities(position As Vector3, radius As Single) As Object
            Return World.GetNearbyEntities(position, radius)
        End Function

        Friend Shared Function GetSearchOrigin() As Vector3
            Return Game.Player.Character.Position
        End Function

        Friend Shared Function IsAttachedTo(entity As Object, other As Object) As Boolean
            Return DirectCast(entity, Entity).IsAttachedTo(DirectCast(other, Entity))
        End Function

        Friend Shared Function GetAttachRotation() As Vector3
            Return GetZeroVector()
        End Function
    End Class
End Namespace
