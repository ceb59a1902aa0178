' Wraps game native calls, Win32 key polling and numbered text lookups behind shared helpers, and
' holds a large set of shared fields that other parts of the class read and write. Text helpers
' map a code or index to an entry fetched through GetText or Localization.StringTable, with one
' fixed fallback entry when nothing matches. Native queries convert their arguments through the
' To*Arg helpers or direct casts, then call [Function].Call with a fixed hash.
' CollectNearbyRecords keeps one cached PedRecord per target in _entryList and refreshes that
' record's four per-slot lists on every call, so _entryList must already exist before it runs.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
Partial Public Class NativeBridge
    ''' <summary>
    ''' When _pendingText is set, BuildStatusText returns it as is instead of composing a path from
    ''' text entries.
    ''' </summary>
    Public Shared _lastResult, _pendingText As Object
    ''' <summary>
    ''' _entryList is the cache that CollectNearbyRecords searches and appends to; it is never
    ''' cleared in this code, so records persist for the life of the shared state.
    ''' </summary>
    Private Shared _entryList As List(Of PedRecord), _lastTickTime As Date, _particleEffects As List(Of ActionStep), _audioCues As List(Of VisibilityHold), _blipRecords As List(Of TimedPush)
    Public Shared PendingEntries As List(Of FollowerGroup)
    Private Shared _lastUpdateTime As Date
    Public Shared CurrentMode As ActionMode
    Private Shared _nearbyPeds As List(Of Ped), _pedCacheMs As Short, _pedScanStamp As Date, _nearbyEntities As List(Of Entity), _entityCacheMs As Short, _entityScanStamp As Date, _spinAngle As Double, _lastInputStamp As Date
    Public Shared _lastPosition As Vector3
    Private Shared _assemblyFileName As Object, _assemblyTitle As Object, _isPaused As Boolean
    Public Shared LogPath As Object, EffectScale As Double, SpeedScale As Double
    Private Shared _pedRecords As List(Of PedCommand), _lastTick As Date, _soundRecords As List(Of SoundRecord), _blockedNames As List(Of String), _settings As List(Of PedRecoveryTask), _textNames As List(Of String), _currentHandle As Integer, _pageSize As Integer, _isMenuOpen As Boolean, _menuItems As List(Of MenuItem), _outputX As Object, _hoverItem As Object, _propRegistry As List(Of PropRecord), _weaponHashes As List(Of WeaponHash), _projectileKinds As List(Of DecalType), _scenarioNames As List(Of String), _handleList As List(Of Integer), _lastUpdateTime2 As Date, _baseResolution As Vector2, _isCursorVisible As Boolean, _routeNames As List(Of String), _allowedModels As List(Of String), _isAltScale As Boolean, _baseWidthScale As Double, _baseHeightScale As Double, _enabled As Boolean, _multiplier As Double, _flushPending As Boolean, _animNames As List(Of String), _crowdPeds As List(Of Ped), _crowdLeader As Object, _pickupRecords As List(Of PedGroup), _primaryModel As Model, _secondaryModel As Model, _vehicleModel As Model, _modelIndex As Integer
    Public Shared _fadeRatio As Double
    Private Shared _doorRecords As List(Of PedWatcher), _doorIdShort As Short, _doorTimer As Double, _doorNames As List(Of String), _doorLabels As List(Of String), _doorStamp As Date, _doorCount As Integer, _doorOpen As Boolean, _doorLocked As Boolean
    Public Shared ActiveSounds As List(Of ActorRecord)
    Private Shared _actorTarget As Object, PendingSounds As List(Of ActorRecord), _actorBusy As Boolean
    Public Shared CurrentState As PlaybackState
    Private Shared IsRunning As Boolean, VolumeScale As Double, IsScanning As Boolean, _cameraRecords As List(Of RagdollHold), _blockRecords As List(Of AnimRecord)
    Private Shared _groupRecords As List(Of DamageTier), _checkRecords As List(Of CacheEntry), _checkPassed As Boolean, _checkStamp As Date
    Public Shared DebugEnabled As Boolean
    Private Shared _debugDrawn As Boolean, _debugLogger As Object, _activeMaterials As List(Of Overlay.Menu), _taskRecords As List(Of EntityCleanup), LookSensitivityX As Double, LookSensitivityY As Double, _blueScale As Double, _alphaScale As Double
    Public Shared _lights As List(Of ChargeAttack), BrItems As List(Of ImpactPush), PrimaryCameraKind As ControlId, SecondaryCameraKind As ControlId
    Public Shared ActiveCamera As Object, CameraPosition As Vector3, PreviousCameraPosition As Vector3, CameraHeading As Double
    Private Shared CameraPitch As Double
    Public Shared BasePitch As Double
    Private Shared DefaultPitch As Double
    Public Shared ZoomDistance, ZoomStep, DefaultLift, TargetLift As Double
    Public Shared UnsetFlag, CounterValue As Short
    Private Shared EntityHandle As Integer
    Public Shared TransitionProgress, TransitionTarget As Double
    Private Shared SideSign As Short, SavedCameraPosition As Vector3, SavedDistance As Double
    Public Shared Smoothing, Multiplier As Double
    Public Shared AimDirection, AimVector, CameraOrigin As Vector3
    Private Shared PropEntity As Object, IsPointing As Boolean
    Public Shared IsEnabled, IsAiming, IsLocked, IsSwitching As Boolean
    Private Shared _cachedPosition, SavedPosition, LookOffset As Vector3, OffsetX, OffsetY, OffsetZ As Double, OffsetStep As Short, AttachedHandle As Integer
    Public Shared EventQueue As List(Of EffectDescriptor)
    Private Shared TrackedEntries As List(Of FadeController), ToggleStates As List(Of Boolean), Renderer As Object, _eventStamp As Date
    Public Shared _eventData, _eventTarget As Object
    Private Shared _lastSpawnTime As Date, _observerNames As List(Of String), _menu As Object, _blockRecordList As List(Of ActiveEntry)
    Public Shared _blockIdShort As Short
    Private Shared _entities As List(Of Scripts2.ScriptHost)
    Public Shared _checkIdShort As Short, _checkRecordList As List(Of CheckRecord)
    Private Shared _checkSource As Object
    Private Shared _checkEnabled As Boolean
    Private Shared _itemRecords As List(Of RagdollBlock)
    Private Shared _pedEntries As List(Of PedEntry)
    Private Shared _lastSampleTime As Date
    Private Shared _lastFrameValue As Double
    Public Shared FrameDelta As Double
    Private Shared _profileTarget As Object
    ''' <summary>
    ''' The high-order bit of the returned Short is set while the key is held, which is why
    ''' IsKeyDown tests for negative values.
    ''' </summary>
    Public Declare Function GetAsyncKeyState Lib "user32" (ByVal p0 As Integer) As Short
    Public Declare Function GetCursorPos Lib "user32" (ByRef p0 As CursorPoint) As Boolean
    Public Declare Function SendMciString Lib "winmm.dll" Alias "mciSendStringA" (ByRef p0 As String, ByRef p1 As String, ByVal p2 As Integer, ByVal p3 As Integer) As Integer
    ''' <summary>
    ''' Each construction calls ReloadConfig, so creating another instance reloads configuration
    ''' again.
    ''' </summary>
    Public Sub New()
        ReloadConfig()
    End Sub
    ''' <summary>
    ''' Creates the directory named by BuildStatusText when it is missing. BuildStatusText is
    ''' evaluated separately for the check and for the create, so both must yield the same text for
    ''' the pair to act on one path.
    ''' </summary>
    Public Shared Sub RunMainLoop()
        If DirectoryExists(BuildStatusText()) = False Then CreateDirectory(BuildStatusText())
    End Sub
    ''' <summary>
    ''' The composed form joins entry 558, the result of WrapDefaultArg and entry 4414, in that
    ''' order. It is used only when _pendingText compares unequal to the empty string in
    ''' CompareStrings.
    ''' </summary>
    Public Shared Function BuildStatusText() As String
        Dim text As String
        If CompareStrings(_pendingText, "", False) <> 0 Then
            text = CStr(_pendingText)
        Else
            text = CStr(GetText(558)) & CStr(WrapDefaultArg()) & CStr(GetText(4414))
        End If
        Return text
    End Function
    ''' <summary>
    ''' Only the listed codes have their own entries. Some are read through GetText and others
    ''' straight from Localization.StringTable, and every other code falls through to entry 4700.
    ''' For example, 24817 gives entry 4668, while 24819 gives entry 4700.
    ''' </summary>
    Public Shared Function GetErrorText(ByVal code As Integer) As String
        Select Case code
            Case -1 : Return CStr(GetText(3958))
            Case 0 : Return CStr(GetText(4446))
            Case 28422 : Return CStr(GetText(4458))
            Case 18905 : Return Localization.StringTable.GetString(4474)
            Case 36864 : Return CStr(GetText(4496))
            Case 24806 : Return CStr(GetText(4512))
            Case 60309 : Return CStr(GetText(4528))
            Case 57005 : Return CStr(GetText(4544))
            Case 63931 : Return CStr(GetText(4566))
            Case 57717 : Return CStr(GetText(4582))
            Case 31086 : Return CStr(GetText(4598))
            Case 39317 : Return Localization.StringTable.GetString(4610)
            Case 23553 : Return CStr(GetText(4622))
            Case 11816 : Return CStr(GetText(4638))
            Case 24816 : Return CStr(GetText(4652))
            Case 24817 : Return CStr(GetText(4668))
            Case 24818 : Return Localization.StringTable.GetString(4684)
        End Select
        Return CStr(GetText(4700))
    End Function
    ''' <summary>
    ''' The target becomes a ped argument and mode is cast to its integer value. first and second go
    ''' through ToShortArg, while third is passed as is and defaults to 0 when omitted.
    ''' </summary>
    Public Shared Sub DrawMarker(ByVal target As Object, ByVal mode As SpeedMode, ByVal first As Short, ByVal second As Short, Optional ByVal third As Short = 0)
        [Function].Call(CType(2750315038012726912UL, Hash), New InputArgument() {ToPedArg(target), ToIntArg(CInt(mode)), ToShortArg(first), ToShortArg(second), third})
    End Sub
    ''' <summary>
    ''' Indices 0 to 6 and 8 to 11 have their own entries. Index 7 and any out-of-range index return
    ''' entry 4700, the same fallback that GetErrorText uses.
    ''' </summary>
    Public Shared Function GetLabelText(ByVal index As Integer) As String
        Select Case index
            Case 0 : Return CStr(GetText(4718))
            Case 1 : Return CStr(GetText(4738))
            Case 2 : Return CStr(GetText(4760))
            Case 3 : Return CStr(GetText(4780))
            Case 4 : Return Localization.StringTable.GetString(4802)
            Case 5 : Return CStr(GetText(4822))
            Case 6 : Return CStr(GetText(4844))
            Case 8 : Return CStr(GetText(4864))
            Case 9 : Return CStr(GetText(4900))
            Case 10 : Return CStr(GetText(4936))
            Case 11 : Return CStr(GetText(4962))
        End Select
        Return Localization.StringTable.GetString(4700)
    End Function
    ''' <summary>
    ''' The handle is parsed from text entry 5004 by ToInt rather than queried from the game.
    ''' </summary>
    Public Shared Function GetPlayerHandle() As Integer
        Return ToInt(GetText(5004))
    End Function
    ''' <summary>
    ''' Zeroes Z on both points before GetDistance, so only horizontal separation counts. (3,4,0)
    ''' and (3,4,50) come out at the same distance as two identical points.
    ''' </summary>
    Public Shared Function GetFlatDistance(ByVal pointA As Vector3, ByVal pointB As Vector3) As Double
        Dim flatA, flatB As Vector3 : flatA = pointA : flatA.Z = 0 : flatB = pointB : flatB.Z = 0 : Return GetDistance(flatA, flatB)
    End Function
    ''' <summary>
    ''' Unlike the ToPedArg helpers, this casts target directly with CType, so a target that is not
    ''' a Ped raises InvalidCastException before the native runs.
    ''' </summary>
    Public Shared Function GetPedFlag(ByVal target As Object, ByVal flag As Integer) As Integer
        Return [Function].Call(Of Integer)(CType(4558360841545231921UL, Hash), New InputArgument() {CType(target, Ped), ToIntArg(flag)})
    End Function
    ''' <summary>
    ''' Takes the same direct Ped cast as GetPedFlag, so it has the same requirement on target.
    ''' </summary>
    Public Shared Function GetPedStat(ByVal target As Object, ByVal stat As Integer) As Integer
        Return [Function].Call(Of Integer)(CType(2330594670382917490UL, Hash), New InputArgument() {CType(target, Ped), ToIntArg(stat)})
    End Function
    ''' <summary>
    ''' When offset is omitted it is Nothing, which makes all three components zero. boneIndex is
    ''' passed without conversion.
    ''' </summary>
    Public Shared Function GetPedPosition(ByVal target As Object, ByVal boneIndex As Integer, Optional ByVal offset As Vector3 = Nothing) As Vector3
        Return [Function].Call(Of Vector3)(CType(1711508347870014286UL, Hash), New InputArgument() {ToEntityArg(target), boneIndex, ToFloatArg(offset.X), ToFloatArg(offset.Y), ToFloatArg(offset.Z)})
    End Function
    ''' <summary>
    ''' Returns Nothing whenever IsPedEntity rejects the target, so callers must check for Nothing
    ''' before using the result.
    ''' </summary>
    Public Shared Function GetPedVehicle(ByVal target As Object) As Vehicle
        Dim vehicle As Vehicle
        If IsPedEntity(target) = True Then
            vehicle = [Function].Call(Of Vehicle)(CType(11137703836139538195UL, Hash), New InputArgument() {CType(target, Entity)})
        Else
            vehicle = Nothing
        End If
        Return vehicle
    End Function
    Public Shared Function IsKeyDown(ByVal key As Keys) As Boolean
        ' The Short result is widened to Integer with its sign kept. For example, 0x8001 arrives
        ' as -32767.
        Dim state As Integer : state = GetAsyncKeyState(CInt(key))
        ' -32767 means held and also pressed since the previous poll, and -32768 means held only.
        ' Every other value, including 1 (pressed earlier but released), counts as up.
        If state = -32767 Then Return True
        Return state = -32768
    End Function
    ''' <summary>
    ''' Finds or creates the PedRecord for target, then overwrites its Ids, Keys, Tags and Codes
    ''' with the values for native slots 0 to 20.
    ''' </summary>
    Public Shared Sub CollectNearbyRecords(ByVal target As Object, Optional ByVal index As Integer = 0)
        Dim record As PedRecord
        record = Nothing
        ' A record matches on its Index only when the index passed in is nonzero; otherwise it
        ' matches when AreSameEntity reports the same entity. The loop stops at the first hit.
        For Each item As PedRecord In _entryList
            If item.Index = index Then
                If index <> 0 Then record = item : Exit For
            End If
            If AreSameEntity(item.Target, target) = True Then record = item : Exit For
        Next
        ' With no match, a new record is appended. IsReady is fixed at creation to whether target
        ' is the player's character and is not re-evaluated on later refreshes.
        If record Is Nothing Then
            record = New PedRecord()
            record.Target = target
            record.Index = index
            record.IsReady = AreSameEntity(target, CType(GetPlayer(), Player).Character)
            _entryList.Add(record)
        End If
        ' The four lists are emptied first so that repeated calls replace values instead of
        ' appending another 21 each time.
        ClearIntList(record.Ids)
        ClearIntList(record.Keys)
        record.Tags.Clear()
        record.Codes.Clear()
        ' The loop covers 21 slots because the range is inclusive. After it ends, the element at
        ' position n in each list belongs to slot n.
        For slot As Short = 0 To 20
            Dim idValue, keyValue, tagValue, codeValue As Integer
            ' The first query passes slot as a raw Short, while the other three go through
            ' ToShortArg. The three queries after it each use their own hash, and each result is
            ' stored in the matching list.
            idValue = [Function].Call(Of Integer)(CType(7490462606036423932UL, Hash), New InputArgument() {ToPedArg(target), slot})
            keyValue = [Function].Call(Of Integer)(CType(334205219021784294UL, Hash), New InputArgument() {CType(target, Ped), ToShortArg(slot)})
            tagValue = [Function].Call(Of Integer)(CType(9911510248128752856UL, Hash), New InputArgument() {ToPedArg(target), ToShortArg(slot)})
            codeValue = [Function].Call(Of Integer)(CType(16226929629455719090UL, Hash), New InputArgument() {ToPedArg(target), ToShortArg(slot)})
            record.Ids.Add(idValue) : record.Keys.Add(keyValue) : record.Tags.Add(tagValue) : record.Codes.Add(codeValue)
        Next
    End Sub
End Class
End Namespace
