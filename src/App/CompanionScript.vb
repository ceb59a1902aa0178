' Runs a game script that lets the player take on a ped outfit and register companions as
' followers, leaders or backups, all driven by keys and overlay menus. The constructor loads the
' settings file, builds the menus, the bindings and the lists, then hooks OnTick and OnKeyDown.
' Each key goes to the control bindings and then to HandleScriptKey, which toggles the main menu,
' routes menu selections, or maps an outfit hotkey to HandleTarget. The companion lists, the
' active switch and the licence panel are shared fields, so every instance reads and writes the
' same ones. ClearOverlay flips the active switch and saves it, and RegisterTarget refuses to
' register a companion while the switch is off.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms

Namespace App
Partial Public Class CompanionScript
    Inherits Script

    ''' <summary>
    ''' Passed as the caption string to ValidateOutfit and to every DrawLabel prompt, so a value
    ''' that is not a String makes those casts throw.
    ''' </summary>
    Private Shared _logger As Object
    ''' <summary>
    ''' Spliced into each companion's blip name and into the hint shown when a companion cannot be
    ''' created.
    ''' </summary>
    Private Shared _blipLabel As Object
    ''' <summary>
    ''' Gates RegisterTarget. It is read from the settings file in the constructor and flipped and
    ''' written back by ClearOverlay, so the choice survives a restart.
    ''' </summary>
    Private Shared _isActive As Boolean
    ''' <summary>
    ''' The IniFile behind every persisted value: the active switch is read from it and written to
    ''' it, and each control binding receives it to store its key.
    ''' </summary>
    Private _hudHandle As Object
    ''' <summary>
    ''' While True, OnKeyDown returns before any handling, so the bindings, the menus and the
    ''' hotkeys all ignore input.
    ''' </summary>
    Private _keyEnabled As Boolean
    ''' <summary>The key that shows and hides the main menu, a setting of the settings menu.</summary>
    Private _menuKey As Object = Keys.F5
    ''' <summary>
    ''' The outfit currently applied to the player, or Nothing. HandleTarget compares it by
    ''' reference to decide whether a request re-selects the same outfit.
    ''' </summary>
    Private _currentTarget As Object
    ''' <summary>
    ''' The outfit menu. Its OpenedAt is stamped with Now after every outfit change or declined
    ''' prompt, and HandleScriptKey sends it the keys the main menu leaves.
    ''' </summary>
    Private _activityTimer As Object
    ''' <summary>
    ''' The PedSession that starts tracking each registered companion's ped. Its result is stored as
    ''' that companion's Target.
    ''' </summary>
    Private _fallbackTarget As Object
    ''' <summary>
    ''' A second gate in OnKeyDown. Like _keyEnabled, it drops every key while set.
    ''' </summary>
    Private _isBusy As Boolean
    ''' <summary>
    ''' The ReportDocument holding the control bindings. It receives each key before the script's
    ''' own handling.
    ''' </summary>
    Private _anchor As Object
    ''' <summary>
    ''' Followers only. Its count after each Add becomes the new follower's Priority.
    ''' </summary>
    Private Shared _allCompanions As List(Of PedState)
    ''' <summary>
    ''' Leaders and backups together, so both kinds draw their Priority from one shared count.
    ''' </summary>
    Private Shared _activeCompanions As List(Of PedState)
    ''' <summary>
    ''' Overwritten on every SpawnGuards call with the closest entity the probe finds. A marker is
    ''' drawn only when it is valid.
    ''' </summary>
    Private _probeEntity As Object
    ''' <summary>
    ''' Created lazily by UpdateSpawner in debug mode and never cleared here. Once it exists,
    ''' SpawnGuards calls ShowOverlay for Aim on every pass.
    ''' </summary>
    Private Shared _spawnService As Object
    ''' <summary>
    ''' The carrier mode that GetOverlayText turns into display text.
    ''' </summary>
    Private Shared _overlayState As CameraTarget.CarrierMode
    ''' <summary>
    ''' Released and set to Nothing by ClearOverlay only when IsJobReady reports it ready; otherwise
    ''' it is kept.
    ''' </summary>
    Private _currentJob As Object
    ''' <summary>
    ''' Holds the PedState wrapping the player while an outfit is applied. HandleTarget adds it on
    ''' apply and removes it on undo.
    ''' </summary>
    Private Shared _spawnedCompanions As List(Of PedState)
    ''' <summary>
    ''' The PedState of the player under the current outfit. ConfigureCompanion runs on it when the
    ''' outfit is removed.
    ''' </summary>
    Private _currentCcompanion As Object
    ''' <summary>
    ''' The wheel whose current cell's Id becomes the Stage2 behavior of each new player PedState.
    ''' </summary>
    Private _companionTask As Object
    ''' <summary>
    ''' The licence panel. Both HandleTarget and RegisterTarget turn on ShowOverlay and stop when
    ''' RunTutorial returns True.
    ''' </summary>
    Private Shared _hud As Object

    ''' <summary>
    ''' The host creates the script with this constructor. It registers the tick and key
    ''' handlers and creates what they read: the lists, the menus, the settings file, the
    ''' licence panel, the helpers and the control bindings. The mode switch starts as last saved
    ''' by ClearOverlay.
    ''' </summary>
    Public Sub New()
        _instance = Me
        ' The script's errors are written to the log (WriteLog), which is off until turned on.
        Audio.NativeBridge.SetLoggingEnabled(True)
        _random = New Random()
        _spawnedCompanions = New List(Of PedState)
        _allCompanions = New List(Of PedState)
        _activeCompanions = New List(Of PedState)
        _markers = New List(Of CargoItem)
        _handles = New List(Of Audio.NativeBridge.NativeWrappers)

        _hudHandle = New App.Ini.IniFile("", "")
        ' The field's present value is the fallback when the settings file has no entry, so a
        ' first run keeps the shared field's default of False.
        _isActive = DirectCast(_hudHandle, App.Ini.IniFile).ReadBool(CStr(LookupHandle(1004)), Localization.StringTable.GetString(1024), _isActive, True)

        ' Three menus share the script name as their title. The main menu (Context) is also handed
        ' to the BindingController, which edits the settings.
        Context = New Overlay.Menu(Audio.NativeBridge.GetScriptName(), False, False)
        _activityTimer = New Overlay.Menu(Audio.NativeBridge.GetScriptName(), False, False)
        _secondaryTarget = New Overlay.Menu(Audio.NativeBridge.GetScriptName(), False, False)
        _source = New Scripts2.ScriptHost.BindingController(Audio.NativeBridge.GetScriptName(), DirectCast(Context, Overlay.Menu))
        ' Registers the menu key with its current value, F5 unless changed. HandleScriptKey reads
        ' it back with FindValue after each settings edit.
        DirectCast(_source, Scripts2.ScriptHost.BindingController).SetValue("MenuKey", "MenuKey", _menuKey, Scripts2.ScriptHost.SettingKind.KeyValue)
        Audio.NativeBridge.LoadDebugSetting()
        _hud = New Scripts2.ScriptHost.ActionSettings()
        ' The licence panel relabels and restores the menus it is given.
        DirectCast(_hud, Scripts2.ScriptHost.ActionSettings)._entries.Add(DirectCast(Context, Overlay.Menu))
        DirectCast(_hud, Scripts2.ScriptHost.ActionSettings)._entries.Add(DirectCast(_activityTimer, Overlay.Menu))
        DirectCast(_hud, Scripts2.ScriptHost.ActionSettings)._entries.Add(DirectCast(_secondaryTarget, Overlay.Menu))
        ' The outfits are loaded once, and the main menu offers them with the mode switch.
        LoadOutfits()
        ' The wheel, the ped session, the event pump and the call-site cache are created before
        ' BuildWheel and before any handler is hooked, so nothing reads them unset.
        _companionTask = New Audio.NativeBridge.FormationGroup()
        _fallbackTarget = New Scripts2.ScriptHost.PedSession()
        _fallbackSource = New Scripts2.ScriptHost.ActionSettings.EventPump()
        _pending = New Audio.NativeBridge.CallSiteCache()

        ' The bindings default to the attack controls that RefreshPlayerState frees, and to the
        ' other controls ReportItem.Update treats as taken; each is saved under its control's name.
        _anchor = New Audio.NativeBridge.ReportDocument()
        _ownerMarker = AddBinding(Audio.NativeBridge.ControlId.Aim, Audio.NativeBridge.EntityKind.Aim)
        _stateFlagA = AddBinding(Audio.NativeBridge.ControlId.Attack, Audio.NativeBridge.EntityKind.Attack)
        _stateFlagB = AddBinding(Audio.NativeBridge.ControlId.Attack2, Audio.NativeBridge.EntityKind.Attack2)
        _stateFlagC = AddBinding(Audio.NativeBridge.ControlId.MeleeAttackAlternate, Audio.NativeBridge.EntityKind.MeleeAttackAlternate)
        _spawnKey = AddBinding(Audio.NativeBridge.ControlId.MeleeAttackHeavy, Audio.NativeBridge.EntityKind.MeleeAttackHeavy)
        _weaponKey = AddBinding(Audio.NativeBridge.ControlId.MeleeAttackLight, Audio.NativeBridge.EntityKind.MeleeAttackLight)
        _pedKey = AddBinding(Audio.NativeBridge.ControlId.MeleeAttack1, Audio.NativeBridge.EntityKind.MeleeAttack1)
        _vehicleKey = AddBinding(Audio.NativeBridge.ControlId.MeleeAttack2, Audio.NativeBridge.EntityKind.MeleeAttack2)
        _condition = AddBinding(Audio.NativeBridge.ControlId.Cover, Audio.NativeBridge.EntityKind.Cover)
        _conditionData = AddBinding(Audio.NativeBridge.ControlId.Context, Audio.NativeBridge.EntityKind.Context)
        ' Both weapon-cycling controls share the SelectWeapon kind, and Detonate below reuses the
        ' Context kind, so a kind can belong to more than one binding.
        _playerRef = AddBinding(Audio.NativeBridge.ControlId.SelectNextWeapon, Audio.NativeBridge.EntityKind.SelectWeapon)
        _routeRef = AddBinding(Audio.NativeBridge.ControlId.SelectPrevWeapon, Audio.NativeBridge.EntityKind.SelectWeapon)
        _targetData = AddBinding(Audio.NativeBridge.ControlId.Detonate, Audio.NativeBridge.EntityKind.Context)
        BuildWheel()
        ' On respawn both sweeps run: UpdateTargets releases the leaders and backups, CullDeadTargets the followers.
        _hasPendingRequest = True
        _isArmed = True

        ' Hooked last, after every field the handlers read has been assigned.
        AddHandler Tick, AddressOf OnTick
        AddHandler KeyDown, AddressOf OnKeyDown
    End Sub

    ''' <summary>
    ''' Each binding is stored in the settings file under its control's enum name; for example,
    ''' ControlId.Cover is saved under "Cover".
    ''' </summary>
    Private Function AddBinding(ByVal control As Audio.NativeBridge.ControlId, ByVal kind As Audio.NativeBridge.EntityKind) As Object
        Return DirectCast(_anchor, Audio.NativeBridge.ReportDocument).AddItem(control.ToString(), control, kind, DirectCast(_hudHandle, App.Ini.IniFile))
    End Function

    ''' <summary>
    ''' Applies an outfit to the player, or removes the current one when the same outfit or Nothing
    ''' is passed. A different outfit first undoes the current one and then applies the new one.
    ''' </summary>
    Private Sub HandleTarget(ByVal o As PedOutfits.OutfitLibrary.OutfitEntry)
        Dim isSame As Boolean
        Dim needsFade As Boolean
        Dim model As Model

        ox()
        CType(_hud, Scripts2.ScriptHost.ActionSettings).ShowOverlay = True
        ' A True result from RunTutorial ends the request before the player is touched.
        If ToBoolean(CType(_hud, Scripts2.ScriptHost.ActionSettings).RunTutorial(False, False, False)) Then
            Return
        End If

        SetEntityFrozen(CType(GetGamePlayer(), Player).Character, False)
        If CBool(NegateBoolean(ValidateOutfit(o, _logger, _activityTimer))) Then
            Return
        End If

        ' Computed before the undo clears _currentTarget; it decides whether the undo is the whole
        ' job.
        isSame = _currentTarget Is o OrElse o Is Nothing
        needsFade = True

        ' The undo runs behind a one-second fade. needsFade becomes False because the screen is
        ' already covered when the new outfit is applied.
        If _currentTarget IsNot Nothing Then
            needsFade = False
            Audio.NativeBridge.FadeOut(True, 1000)
            PauseScript(1000)
            Try
                ' The player's PedState is reconfigured, the outfit restores the ped, and both
                ' references are dropped. The player then gets a fixed max health of 200 and
                ' health of 100.
                ConfigureCompanion(_currentCcompanion)
                CType(_currentTarget, PedOutfits.OutfitLibrary.OutfitEntry).RefreshPed(False, False)
                _currentTarget = Nothing
                _spawnedCompanions.Remove(CType(_currentCcompanion, PedState))
                _currentCcompanion = Nothing
                SetPedMaxHealth(CType(GetGamePlayer(), Player).Character, 200)
                SetHealthValue(GetCharacterOf(GetGamePlayer()), 100)

            Catch ex As Exception
                Audio.NativeBridge.WriteLog(ToLogString(ConcatTriple(Localization.StringTable.GetString(3082), GetExceptionText(ex), Localization.StringTable.GetString(3134)) & GetErrorStackTrace(ex)), True, False, True, "", 0)

            End Try

            ' Re-selecting the applied outfit, or passing Nothing, acts as a toggle: the screen
            ' comes back and nothing new is applied.
            If isSame Then
                Audio.NativeBridge.FadeOut(False, 1000)
                Return
            End If

        ElseIf o Is Nothing Then
            Return

        End If

        model = o.ResolveModel(0)
        model.Request()

        ' If the model is not loaded yet, the user is prompted. A declined prompt ends the
        ' request, and the screen is restored only if the undo above covered it.
        If Not IsOutfitModelReady(o) Then
            ' Declining after an undo leaves the player with no outfit, because _currentTarget was
            ' already cleared.
            If ToBoolean(NegateBoolean(Audio.NativeBridge.DrawLabel(ConcatTriple(LookupHandle(3142), o.ModelName, LookupHandle(3196)), DirectCast(_logger, String), True, DirectCast(LookupHandle(3370), String), True, 0.3, 0, 80))) Then
                CType(_activityTimer, Overlay.Menu).OpenedAt = Now
                If Not needsFade Then
                    Audio.NativeBridge.FadeOut(False, 1000)
                End If
                Return
            End If

            CType(_activityTimer, Overlay.Menu).OpenedAt = Now
        End If

        ' Assigned before the apply step. Apply errors are caught and logged, so _currentTarget
        ' names o even when the apply fails.
        _currentTarget = o

        ' Only a first-time apply still needs its own fade. Every path that began a FadeOut(True)
        ' ends with a FadeOut(False) call.
        If needsFade Then
            Audio.NativeBridge.FadeOut(True, 500)
            PauseScript(1000)
        End If

        Try
            Audio.NativeBridge.SetEntityVisibility(CType(GetGamePlayer(), Player).Character, True, True)
            RecordPropPosition(CType(GetCharacterOf(GetGamePlayer()), Entity).Position)
            o.ApplyOutfit(CType(GetCharacterOf(GetGamePlayer()), Ped), False, False, False)
            ' The player character itself becomes the tracked PedState, paired with the outfit
            ' that was applied to it.
            _currentCcompanion = New PedState(CType(GetCharacterOf(GetGamePlayer()), Ped), o)
            _spawnedCompanions.Add(CType(_currentCcompanion, PedState))
            ' The wheel's current cell Id is cast straight to Behavior. Any exception in this
            ' block is logged, and the fade still completes below.
            CType(_currentCcompanion, PedState).Stage2 = CType(CType(GetWheelCell(_companionTask), Audio.NativeBridge.FormationGroup.MenuCell).Id, Behavior)

        Catch ex As Exception
            Audio.NativeBridge.WriteLog(CStr(ConcatLogText(ConcatTriple(Localization.StringTable.GetString(3378), ex.Message, LookupHandle(3134)), GetErrorStackTrace(ex))), True, False, True, "", 0)

        End Try

        Audio.NativeBridge.FadeOut(False, 1000)
        CType(_activityTimer, Overlay.Menu).OpenedAt = Now

    End Sub

    ''' <summary>
    ''' Shows the outfit's notes as a hint, then registers it as a follower (both flags False).
    ''' </summary>
    Private Sub AnnounceTarget(ByVal o As PedOutfits.OutfitLibrary.OutfitEntry)
        ShowHint(ConcatNoteText(LookupHandle(3428), o.Notes))
        RegisterTarget(o, False, False)

    End Sub

    ''' <summary>
    ''' Despite its name, registers the outfit as a leader, with a red blip.
    ''' </summary>
    Private Sub AnnounceRelease(ByVal o As PedOutfits.OutfitLibrary.OutfitEntry)
        ShowHint(ConcatNoteText(LookupHandle(3454), o.Notes))
        RegisterTarget(o, True, False)

    End Sub

    ''' <summary>
    ''' Registers the outfit as a backup, with a yellow blip.
    ''' </summary>
    Private Sub AnnounceRecall(ByVal o As PedOutfits.OutfitLibrary.OutfitEntry)
        ShowHint(ConcatNoteText(LookupHandle(3482), o.Notes))
        RegisterTarget(o, False, True)

    End Sub

    ''' <summary>
    ''' Creates a companion from an outfit and files it by role. Leaders and backups go into
    ''' _activeCompanions, and everything else becomes a follower in _allCompanions.
    ''' </summary>
    Private Sub RegisterTarget(ByVal o As PedOutfits.OutfitLibrary.OutfitEntry, Optional ByVal isLeader As Boolean = False, Optional ByVal isBackup As Boolean = False)
        Dim item As CargoItem

        ' While the switch is off, only a label is drawn. No CargoItem is created and no list
        ' changes.
        If Not _isActive Then
            lp()
            Audio.NativeBridge.DrawLabel(LookupHandle(3512), DirectCast(_logger, String), False, Localization.StringTable.GetString(3370), True, 0.3, 0, 80)
            Return
        End If

        CType(_hud, Scripts2.ScriptHost.ActionSettings).ShowOverlay = True
        If ToBoolean(CType(_hud, Scripts2.ScriptHost.ActionSettings).RunTutorial(False, False, False)) Then
            Return
        End If

        If ToBoolean(NegateBoolean(ValidateOutfit(o, _logger, _activityTimer))) Then
            Return
        End If

        ' A CargoItem that reports not active is dropped after a hint, so no blip or list is
        ' touched.
        item = New CargoItem(o)
        If Not item.IsActive Then
            ShowHint(String.Concat(DirectCast(LookupHandle(3780), String), DirectCast(_blipLabel, String), DirectCast(LookupHandle(3814), String)))
            Return
        End If

        ' isLeader is checked first, so passing both flags yields a leader.
        If isLeader Then
            item.CachedEntity = GetCharacterOf(GetGamePlayer())
            SetBlipName(item.ActiveVehicle, ConcatTriple(LookupHandle(3612), _blipLabel, LookupHandle(3630)))
            ColorBlip(item.ActiveVehicle, BlipColor.Red)
            CType(item.Binding, PedState).IsRagdolled = True
            _activeCompanions.Add(CType(item.Binding, PedState))
            ShowHint(LookupHandle(3636))
            ' Priority is the list count after the Add. After one leader, a new backup gets 2.
            ' CShort overflows past 32767.
            item.Priority = CShort(CountCompanions(_activeCompanions))
            item.Target = CType(_fallbackTarget, Scripts2.ScriptHost.PedSession).TrackNewPed(CType(CType(item.Binding, PedState).Target, Ped))

        ElseIf isBackup Then
            SetBlipName(item.ActiveVehicle, ConcatTriple(LookupHandle(3672), _blipLabel, LookupHandle(3630)))
            ColorBlip(item.ActiveVehicle, BlipColor.Yellow)
            CType(item.Binding, PedState).IsDead2 = True
            ' Backups alone get a ThreatLevel of 30.0 and are tracked through TrackHandle rather
            ' than TrackNewPed.
            item.ThreatLevel = 30.0
            _activeCompanions.Add(CType(item.Binding, PedState))
            ShowHint(LookupHandle(3692))
            item.Priority = CShort(CountCompanions(_activeCompanions))
            item.Target = TrackBackupPed(_fallbackTarget, CType(item.Binding, PedState).Target)

        Else
            ' Followers take the player as their Leader and begin tracking the player's character.
            ' Their blip color is set directly on the Blip, to the same effect as ColorBlip.
            item.Leader = GetCharacterOf(GetGamePlayer())
            SetBlipName(item.ActiveVehicle, String.Concat(DirectCast(LookupHandle(3730), String), DirectCast(_blipLabel, String), DirectCast(LookupHandle(3630), String)))
            CType(item.ActiveVehicle, Blip).Color = BlipColor.Blue
            CType(item.Binding, PedState).TrackEntity(CType(GetCharacterOf(GetGamePlayer()), Entity))
            CType(item.Binding, PedState).IsPaused2 = True
            _allCompanions.Add(CType(item.Binding, PedState))
            ShowHint(LookupHandle(3746))
            ' Followers count only among themselves. The third follower gets Priority 3 however
            ' many leaders exist.
            item.Priority = CShort(_allCompanions.Count)
            item.Target = CType(_fallbackTarget, Scripts2.ScriptHost.PedSession).TrackPed(CType(CType(item.Binding, PedState).Target, Ped))

        End If

    End Sub

    ''' <summary>
    ''' Flips the active switch and saves it at once, so the next start reads the new value.
    ''' </summary>
    Private Sub ClearOverlay()
        _isActive = Not _isActive
        SaveIniBool(_hudHandle, LookupHandle(1004), Localization.StringTable.GetString(1024), _isActive)

        ' IsJobReady is checked with strict set to False. A job that is not ready survives the
        ' toggle untouched.
        If _currentJob IsNot Nothing AndAlso IsJobReady(_currentJob, False) Then
            CType(_currentJob, CameraTarget).ReleaseCarrier()
            ReleaseJobEntities(_currentJob)
            _currentJob = Nothing
        End If

    End Sub

    Private Sub OnKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' If either flag is set, the key is dropped completely. Neither _anchor nor HandleScriptKey sees it.
        If _keyEnabled Then
            Return
        End If

        If _isBusy Then
            Return
        End If

        ' The return value of HandleKey is ignored, so a key used by a binding still reaches the
        ' menus and the hotkeys below.
        If _anchor IsNot Nothing Then
            SendKeyToBindings(_anchor, e.KeyCode)
        End If

        HandleScriptKey(e.KeyCode)

    End Sub

    ''' <summary>
    ''' Debug-only. It clones a nearby human ped while Ctrl and NumPad0 are held, then probes for
    ''' the closest entity and marks it.
    ''' </summary>
    Private Sub SpawnGuards()
        Dim excluded As List(Of Integer)

        If Not IsDebugEnabled() Then
            Return
        End If

        If IsKeyHeld(Keys.ControlKey) AndAlso IsKeyHeld(Keys.NumPad0) Then
            Dim model As Model = Nothing
            ' Takes the first valid, living, human ped within 500 units whose model hash differs
            ' from the player's. Errors from a single ped are swallowed so the scan can continue.
            Dim peds As Ped() = World.GetNearbyPeds(GetPlayerLocation(), 500.0F)

            For Each ped As Ped In peds
                Try
                    If IsGameEntityValid(ped) Then
                        If GetModelOf(ped).Hash <> GetModelOf(GetCharacterOf(GetGamePlayer())).Hash AndAlso IsLivingEntity(ped) AndAlso [Function].Call(Of Boolean)(Hash.IS_PED_HUMAN, ped) Then
                            model = GetModelOf(ped)
                            Exit For
                        End If
                    End If

                Catch

                End Try
            Next

            Dim guard As Ped = World.CreatePed(model, GetPlayerLocation())
            ' The 100 ms wait comes before the validity check. The new ped then gets 1000 max
            ' health and 1000 health.
            Script.Wait(100)

            If IsGameEntityValid(guard) Then
                SetPedMaxHealth(guard, 1000)
                guard.Health = 1000
                Audio.NativeBridge.ShowDebugText(LookupHandle(3844), 1000)
            End If
        End If

        excluded = New List(Of Integer)()
        ' A fresh exclusion list is built each call, so no entity is ever skipped between calls.
        _probeEntity = Audio.NativeBridge.FindClosestEntity(Nothing, 5.0, True, True, True, excluded, True, GetCameraOrigin(), Audio.NativeBridge.GetCameraPosition(False), False, True, True, 200.0)

        If IsGameEntityValid(_probeEntity) Then
            ' The marker sits one unit below the entity's position, because Vector3.WorldDown is
            ' (0, 0, -1).
            Audio.NativeBridge.DrawMarker(Localization.StringTable.GetString(3880), SumVectors(CType(_probeEntity, Entity).Position, Vector3.WorldDown), Nothing, Nothing, True, True, 0.3, 0, True)
        End If

        If _spawnService IsNot Nothing Then
            Audio.NativeBridge.ShowOverlay(Audio.NativeBridge.ControlId.Aim, False)
        End If

    End Sub

    ''' <summary>
    ''' Outside debug mode the scan state is neither created nor updated.
    ''' </summary>
    Private Sub UpdateSpawner()
        If Not IsDebugEnabled() Then
            Return
        End If

        If _spawnService Is Nothing Then
            _spawnService = New Audio.NativeBridge.ScanState()
        End If

        CType(_spawnService, Audio.NativeBridge.ScanState).ProcessInput()
        qe(_spawnService)

    End Sub

    ''' <summary>
    ''' None and any mode not listed share the same text. Lifting reads the string table directly,
    ''' while the others go through LookupHandle.
    ''' </summary>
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
                text = Localization.StringTable.GetString(4016)
            Case CameraTarget.CarrierMode.Carrying
                text = DirectCast(LookupHandle(3988), String)
            Case CameraTarget.CarrierMode.Dancing
                text = DirectCast(LookupHandle(3886), String)
            Case CameraTarget.CarrierMode.Lowering
                text = DirectCast(LookupHandle(3932), String)
            Case CameraTarget.CarrierMode.Finished
                text = DirectCast(LookupHandle(3900), String)
            Case Else
                text = DirectCast(LookupHandle(3958), String)
        End Select

        Return text

    End Function

    ''' <summary>
    ''' The obfuscator's start-up hooks at the head of HandleTarget and of the inactive branch.
    ''' </summary>
    Friend Shared Sub ox()
        k.Bootstrap.gbi()
    End Sub

    Friend Shared Sub lp()
        k.Bootstrap.gbi()
    End Sub

    ''' <summary>
    ''' CBool maps Nothing to False, converts strings such as "True", and throws
    ''' InvalidCastException on values it cannot convert.
    ''' </summary>
    Friend Shared Function ToBoolean(ByVal value As Object) As Boolean
        Return CBool(value)
    End Function

    ''' <summary>
    ''' Returned as Object; each caller casts the result to Player or hands it to GetCharacterOf.
    ''' </summary>
    Friend Shared Function GetGamePlayer() As Object
        Return GetPlayer()
    End Function

    Friend Shared Sub SetEntityFrozen(ByVal entity As Object, ByVal value As Boolean)
        SetFreezePosition(entity, value)
    End Sub

    ''' <summary>
    ''' True when the entry may be used: no entry, a ready model, or a confirmed prompt.
    ''' </summary>
    Friend Shared Function ValidateOutfit(ByVal o As PedOutfits.OutfitLibrary.OutfitEntry, ByVal caption As Object, ByVal menu As Object) As Object
        Return PedOutfits.OutfitLibrary.OutfitEntry.ValidateEntry(o, caption, menu)
    End Function

    ''' <summary>
    ''' The result is a boxed Boolean, which callers unwrap with CBool or ToBoolean.
    ''' </summary>
    Friend Shared Function NegateBoolean(ByVal value As Object) As Object
        Return Not CBool(value)
    End Function

    Friend Shared Sub PauseScript(ByVal milliseconds As Integer)
        Script.Wait(milliseconds)
    End Sub

    Friend Shared Sub ConfigureCompanion(ByVal companion As Object)
        DirectCast(companion, PedState).ConfigurePed()
    End Sub

    Friend Shared Sub SetPedMaxHealth(ByVal ped As Object, ByVal value As Integer)
        DirectCast(ped, Ped).MaxHealth = value
    End Sub

    Friend Shared Function GetCharacterOf(ByVal player As Object) As Object
        Return GetPlayerCharacter(player)
    End Function

    Friend Shared Sub SetHealthValue(ByVal entity As Object, ByVal value As Integer)
        DirectCast(entity, Entity).Health = value
    End Sub

    Friend Shared Function GetExceptionText(ByVal ex As Object) As Object
        Return GetErrorText(ex)
    End Function

    Friend Shared Function GetErrorStackTrace(ByVal ex As Object) As Object
        Return Audio.NativeBridge.GetStackTrace(ex)
    End Function

    Friend Shared Function ToLogString(ByVal value As Object) As String
        Return CStr(value)
    End Function

    Friend Shared Function IsOutfitModelReady(ByVal o As PedOutfits.OutfitLibrary.OutfitEntry) As Boolean
        Return o.IsModelReady()
    End Function

    ''' <summary>
    ''' Records the spot where the outfit's props are created, so a later start can clear them.
    ''' </summary>
    Friend Shared Sub RecordPropPosition(ByVal position As Vector3)
        Audio.NativeBridge.WriteVector(position)
    End Sub

    ''' <summary>
    ''' The wheel's current cell; its CurrentCell field stays Nothing until the first pick.
    ''' </summary>
    Friend Shared Function GetWheelCell(ByVal task As Object) As Object
        Return DirectCast(task, Audio.NativeBridge.FormationGroup).GetCurrentCell()
    End Function

    ''' <summary>
    ''' CStr(Nothing) yields Nothing, which String.Concat treats as empty. ("A", Nothing, "B") gives
    ''' "AB", so a missing part simply drops out.
    ''' </summary>
    Friend Shared Function ConcatTriple(ByVal first As Object, ByVal second As Object, ByVal third As Object) As String
        Return String.Concat(CStr(first), CStr(second), CStr(third))
    End Function

    Friend Shared Function ConcatNoteText(ByVal first As Object, ByVal second As Object) As String
        Return ConcatStrings(first, second)
    End Function

    Friend Shared Function ConcatLogText(ByVal first As Object, ByVal second As Object) As String
        Return ConcatStrings(first, second)
    End Function

    Friend Shared Sub ShowHint(ByVal message As Object)
        ShowSubtitle(message)
    End Sub

    Friend Shared Sub SetBlipName(ByVal blip As Object, ByVal name As Object)
        DirectCast(blip, Blip).Name = CStr(name)
    End Sub

    Friend Shared Sub ColorBlip(ByVal blip As Object, ByVal color As BlipColor)
        DirectCast(blip, Blip).Color = color
    End Sub

    ''' <summary>
    ''' Throws NullReferenceException for Nothing. Both lists are created in the constructor before
    ''' any registration can run.
    ''' </summary>
    Private Shared Function CountCompanions(ByVal list As List(Of PedState)) As Integer
        Return list.Count
    End Function

    Friend Shared Function TrackBackupPed(ByVal session As Object, ByVal ped As Object) As Object
        Return DirectCast(session, Scripts2.ScriptHost.PedSession).TrackHandle(DirectCast(ped, Ped))
    End Function

    ''' <summary>
    ''' Writes the value under the given key and section, the same pair the constructor reads.
    ''' </summary>
    Friend Shared Sub SaveIniBool(ByVal writer As Object, ByVal key As Object, ByVal section As Object, ByVal value As Boolean)
        DirectCast(writer, App.Ini.IniFile).WriteBool(CStr(key), CStr(section), value)
    End Sub

    Friend Shared Function IsJobReady(ByVal job As Object, ByVal strict As Boolean) As Boolean
        Return IsJobActive(job, strict)
    End Function

    Friend Shared Sub ReleaseJobEntities(ByVal job As Object)
        DisposeJob(job)
    End Sub

    ''' <summary>
    ''' The script's own key handling: the key goes to the main menu, which acts on it.
    ''' </summary>
    Private Sub HandleScriptKey(ByVal key As Keys)
        ' While the settings menu is shown, the key edits its selected setting first; a Back that
        ' closes it reopens the main menu, which then drops that key (OpenedAt).
        ' An edited menu key or debug switch takes effect at once.
        If _source IsNot Nothing AndAlso DirectCast(ReadHandleName(_source), Overlay.Menu).IsSelectionSaved Then
            If DirectCast(_source, Scripts2.ScriptHost.BindingController).HandleKeyInput(key) Then
                DirectCast(_source, Scripts2.ScriptHost.BindingController).FindValue(_menuKey, "MenuKey")
                DirectCast(_source, Scripts2.ScriptHost.BindingController).FindValue(Audio.NativeBridge.DebugEnabled, "DebugEnabled")
            End If
        End If
        ' The menu key shows the main menu when it is hidden and hides it when it is shown.
        If key = CType(_menuKey, Keys) Then
            If DirectCast(Context, Overlay.Menu).IsSelectionSaved Then
                StopChannel(Context)
            Else
                ResumeChannel(Context)
            End If
            Return
        End If
        ' The main menu and the outfit's menu act on their selected item; a key that neither shown
        ' menu takes is an outfit's hotkey.
        Dim result As Overlay.Menu.MenuGroup = Overlay.Menu.MenuGroup.None
        ' Reaching this point means the key was not the menu key. The main menu gets it first, and
        ' a Selected result runs SelectMainItem.
        If Context IsNot Nothing Then
            result = DirectCast(Context, Overlay.Menu).ProcessKey(key)
            If result = Overlay.Menu.MenuGroup.Selected Then
                SelectMainItem()
            End If
        End If
        ' The outfit menu is asked only when the main menu returned None. A key the main menu
        ' handled never reaches the outfit menu or the hotkey lookup.
        If result = Overlay.Menu.MenuGroup.None AndAlso _activityTimer IsNot Nothing Then
            result = DirectCast(_activityTimer, Overlay.Menu).ProcessKey(key)
            If result = Overlay.Menu.MenuGroup.Selected Then
                SelectOutfitItem()
            End If
        End If
        If result = Overlay.Menu.MenuGroup.None AndAlso _outfits IsNot Nothing Then
            ' A hotkey is applied through HandleTarget, so pressing the hotkey of the outfit
            ' already worn removes that outfit.
            Dim o As PedOutfits.OutfitLibrary.OutfitEntry = _outfits.FindEntryByKey(key)
            If o IsNot Nothing Then
                HandleTarget(o)
            End If
        End If
    End Sub

    Friend Shared Sub SendKeyToBindings(ByVal anchor As Object, ByVal key As Keys)
        DirectCast(anchor, Audio.NativeBridge.ReportDocument).HandleKey(key)
    End Sub

    ''' <summary>
    ''' Gates the debug tools (the ped clone and the scan editor): NativeBridge's debug switch, the
    ''' one the debug points (AddEntry) check too.
    ''' </summary>
    Friend Shared Function IsDebugEnabled() As Boolean
        Return Audio.NativeBridge.DebugEnabled
    End Function

    ''' <summary>
    ''' Polls the key's current state rather than waiting for an event. SpawnGuards uses it to test
    ''' the Ctrl and NumPad0 combination.
    ''' </summary>
    Friend Shared Function IsKeyHeld(ByVal key As Keys) As Boolean
        Return Audio.NativeBridge.IsKeyDown(key)
    End Function

    Friend Shared Function GetPlayerLocation() As Vector3
        Return GetSearchOrigin()
    End Function

    ''' <summary>
    ''' Guards every use of a ped or probe result. The clone and the marker steps run only for
    ''' entities it accepts.
    ''' </summary>
    Friend Shared Function IsGameEntityValid(ByVal entity As Object) As Boolean
        Return Audio.NativeBridge.IsEntityValid(entity)
    End Function

    Friend Shared Function GetModelOf(ByVal entity As Object) As Model
        Return GetEntityModel(entity)
    End Function

    Friend Shared Function IsLivingEntity(ByVal entity As Object) As Boolean
        Return DirectCast(entity, Entity).IsAlive
    End Function

    Friend Shared Function GetCameraOrigin() As Vector3
        Return Audio.NativeBridge.GetCameraRotation()
    End Function

    Friend Shared Function SumVectors(ByVal first As Vector3, ByVal second As Vector3) As Vector3
        Return AddVector(first, second)
    End Function

    ''' <summary>
    ''' The scan editor's step after its input. ProcessInput already draws, edits and saves, and
    ''' nothing in the code says what this step adds, so it does nothing.
    ''' </summary>
    Friend Shared Sub qe(ByVal scan As Object)
    End Sub

End Class
End Namespace
