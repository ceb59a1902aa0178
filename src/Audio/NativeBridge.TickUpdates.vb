' Keeps the shared per-tick state of the native bridge up to date and wraps a few native calls.
' ReleaseAll is the tick entry point: it runs a fixed chain of update helpers, walks each shared
' record list from the end, drops any record whose update throws, draws the active menus, and ends
' with emitter fading and group updates. LoadScaleSettings fills four scale fields from an ini
' file, and CalculateBrightness and CalculateContrast combine those fields with native integer
' readings. The light helpers and FadeEmitters swallow per-item failures and keep the item in its
' list.
Namespace Audio
Partial Public Class NativeBridge


#Region "vars"

    ''' <summary>
    ''' Shared list that FadeEmitters updates on every ReleaseAll pass and then prunes with
    ''' RemoveInvalid.
    ''' </summary>
    Public Shared _brItems As List(Of ImpactPush)

#End Region

    ''' <summary>
    ''' Creates _debugLogger on first use, sets its menu offsets, and adds it to _activeMaterials
    ''' only if it is not already there, so repeated calls never add a duplicate. The default
    ''' Nothing gives a zero vector, which sets both offsets to 0.
    ''' </summary>
    Public Shared Sub SetMaterialOffset(Optional offset As GTA.Math.Vector2 = Nothing)
        If _debugLogger Is Nothing Then
            ResetDebugLogger(CStr(GetText(24478)))
        End If

        CType(_debugLogger, Overlay.Menu).LabelOffset = offset.X
        CType(_debugLogger, Overlay.Menu).StartY = offset.Y

        If Not _activeMaterials.Contains(CType(_debugLogger, Overlay.Menu)) Then
            _activeMaterials.Add(CType(_debugLogger, Overlay.Menu))

        End If
    End Sub

    ''' <summary>
    ''' If the cast to GTA.Entity or the EntityCleanup constructor throws, the exception is
    ''' swallowed and no record is added.
    ''' </summary>
    Public Shared Sub TrackEntity(entity As Object, Optional interval As Short = 1000, Optional persistent As Boolean = False)
        Try
            Dim record As New EntityCleanup(CType(entity, GTA.Entity), interval, persistent)
            _taskRecords.Add(record)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each record loop runs from the last index down to 0, so a RemoveAt in the Catch never shifts
    ''' an item that has not been visited yet. Any exception a record raises removes that record.
    ''' </summary>
    Public Shared Sub ReleaseAll()
        SampleFrameDelta()
        AdvanceThrottleTime()
        PruneSettings()
        UpdatePedEntries()
        DrawDebugOverlay()
        MonitorRagdollPeds()

        Dim itemIndex As Integer = CountRagdollBlocks(_itemRecords) - 1
        While itemIndex >= 0
            Try
                _itemRecords(itemIndex).MonitorRagdoll()
            Catch ex As Exception
                RemoveRagdollBlockAt(_itemRecords, itemIndex)
            End Try
            itemIndex -= 1
        End While

        Dim damageIndex As Integer = _damageRecords.Count - 1
        While damageIndex >= 0
            Try
                _damageRecords(damageIndex).Update()
                ' Throwing on purpose sends a paused record to the Catch, which removes it from
                ' the list.
                If _damageRecords(damageIndex).IsPaused Then Throw New Exception(CStr(GetText(24492)))
            Catch ex As Exception
                RemoveDamageRecordAt(_damageRecords, damageIndex)
            End Try
            damageIndex -= 1
        End While

        Dim checkIndex As Integer = CountCheckRecords(_checkRecordList) - 1
        While checkIndex >= 0
            Try
                ApplyCheckRecordForces(_checkRecordList(checkIndex))
                ' Same removal path as above, used here for bound check records.
                If _checkRecordList(checkIndex)._isBound Then Throw New Exception(CStr(GetText(24492)))
            Catch ex As Exception
                RemoveCheckRecordAt(_checkRecordList, checkIndex)
            End Try

            checkIndex -= 1
        End While

        Dim taskIndex As Integer = _taskRecords.Count - 1
        While taskIndex >= 0
            Try
                _taskRecords(taskIndex).Sweep()
            Catch ex As Exception
                RemoveEntityCleanupAt(_taskRecords, taskIndex)
            End Try
            taskIndex -= 1
        End While

        Dim blipIndex As Integer = _blipRecords.Count - 1
        While blipIndex >= 0
            Try
                UpdateTimedPush(_blipRecords(blipIndex))
            Catch ex As Exception
                _blipRecords.RemoveAt(blipIndex)
            End Try

            blipIndex -= 1
        End While

        Dim stepIndex As Integer = CountAtItems(_particleEffects) - 1
        While stepIndex >= 0
            Try
                _particleEffects(stepIndex).MonitorTimeout()
            Catch ex As Exception
                RemoveAtItem(_particleEffects, stepIndex)
            End Try

            stepIndex -= 1
        End While

        Dim cueIndex As Integer = CountVisibilityHolds(_audioCues) - 1
        While cueIndex >= 0
            Try
                MonitorVisibilityHold(_audioCues(cueIndex))
            Catch ex As Exception
                _audioCues.RemoveAt(cueIndex)
            End Try

            cueIndex -= 1
        End While

        If CountMenus(_activeMaterials) > 0 Then
            ' DrawOverlayMenu must not add to or remove from _activeMaterials, or the For Each throws
            ' InvalidOperationException.
            For Each entry As Overlay.Menu In _activeMaterials
                entry.IsSelectionSaved = True

                DrawOverlayMenu(entry)
            Next
        End If

        RemoveAllEntries()
        FadeEmitters(1)
        DrawDebugEntries()

        If _isMenuOpen Then
            ' The flag is cleared before StartSpawnSequence runs, so that step runs once each time the
            ' flag is set.
            _isMenuOpen = False
            StartSpawnSequence()
        End If

        UpdatePedGroups(10)

        If _checkEnabled Then
            LoadStoredPositions()
        End If
    End Sub

    ''' <summary>
    ''' Reads the file only while LookSensitivityX still holds -1, so once it has been loaded, later
    ''' calls return at once. Each of the four values defaults to 1.
    ''' </summary>
    Public Shared Sub LoadScaleSettings()
        If Not LookSensitivityX = -1 Then Return

        Dim ini As New App.Ini.IniFile("", CStr(GetSettingsFolder()))

        LookSensitivityX = ini.ReadDouble(CStr(GetText(24504)), CStr(GetText(1024)), 1, True)

        LookSensitivityY = ini.ReadDouble(CStr(GetText(24554)), CStr(GetText(1024)), 1, True)

        _blueScale = ini.ReadDouble(CStr(GetText(24604)), CStr(GetText(1024)), 1, True)

        _alphaScale = ini.ReadDouble(CStr(GetText(24654)), CStr(GetText(1024)), 1, True)


    End Sub

    ''' <summary>
    ''' Boolean Nothing means False. With alternate set, one native reading is used: 200 gives
    ''' (200-127)*1*0.5 = 36.5 before RoundValue at a sensitivity of 1. Otherwise two readings are
    ''' shifted by 127, summed and scaled by _blueScale: 200 and 127 give (73+0)*1 = 73. CInt rounds
    ''' fractions to the nearest even number.
    ''' </summary>
    Public Shared Function CalculateBrightness(Optional alternate As Boolean = Nothing) As Integer
        EnsureScaleSettingsLoaded()

        If alternate Then
            Dim result As Integer = CInt(RoundValue((GTA.Native.Function.Call(Of Integer)(CType(15663090593132522535UL, GTA.Native.Hash), ToIntArg(0), 13) - 127) * LookSensitivityX * 0.5))

            Return result
        End If

        Dim result2 As Integer = CInt((GTA.Native.Function.Call(Of Integer)(CType(15663090593132522535UL, GTA.Native.Hash), 0, ToIntArg(6)) - 127 + (GTA.Native.Function.Call(Of Integer)(CType(15663090593132522535UL, GTA.Native.Hash), ToIntArg(0), ToIntArg(5)) - 127)) * _blueScale)

        Return result2

    End Function

    ''' <summary>
    ''' The branch test is the reverse of CalculateBrightness's. When alternate is False, two
    ''' readings are summed and scaled by _alphaScale. When it is True, one reading is scaled by
    ''' LookSensitivityY*0.5. A reading of 127 adds 0 in both cases.
    ''' </summary>
    Public Shared Function CalculateContrast(Optional alternate As Boolean = Nothing) As Integer
        EnsureScaleSettingsLoaded()

        If Not alternate Then
            Dim result As Integer = CInt(RoundValue((GTA.Native.Function.Call(Of Integer)(CType(15663090593132522535UL, GTA.Native.Hash), ToIntArg(0), ToIntArg(4)) - 127 + (GTA.Native.Function.Call(Of Integer)(CType(15663090593132522535UL, GTA.Native.Hash), ToIntArg(0), ToIntArg(3)) - 127)) * _alphaScale))

            Return result
        End If

        Dim result2 As Integer = CInt(RoundValue((GTA.Native.Function.Call(Of Integer)(CType(15663090593132522535UL, GTA.Native.Hash), 0, ToIntArg(12)) - 127) * LookSensitivityY * 0.5))

        Return result2

    End Function


    Public Shared Function GetEntityNativeInt(entity As Object, index As Integer) As Integer
        Dim outArg As New GTA.Native.OutputArgument()

        ' The output argument is passed to the native but never read; only the integer result is
        ' returned.
        Return GTA.Native.Function.Call(Of Integer)(CType(3319718231269668700L, GTA.Native.Hash), ToPedArg(entity), ToIntArg(index), outArg)
    End Function

    Public Shared Function HasEntityModel(entity As Object) As Boolean
        Return GTA.Native.Function.Call(Of Boolean)(CType(4168859234758687272L, GTA.Native.Hash), ToIntArg(GetEntityModel(entity).Hash))
    End Function

    Public Shared Function GetPlayerIndex() As Short

        ' CShort throws OverflowException if the native returns a value outside the Short range.
        Return CShort(GTA.Native.Function.Call(Of Integer)(CType(8777473353230940598L, GTA.Native.Hash), ToPedArg(GetPlayerCharacter(GetPlayer()))))
    End Function

    Public Shared Sub SetLightIntensity(value As Double)
        ' The loop bound comes from CountChargeAttacks rather than _lights.Count, and any item
        ' that throws is skipped but not removed.
        Dim index As Integer = CountChargeAttacks(_lights) - 1
        While index >= 0
            Try
                _lights(index).SetSpeedLimit(value)
            Catch ex As Exception
            End Try
            index -= 1
        End While
    End Sub

    Public Shared Sub SetAllLightIntensities(value As Double)
        ' Unlike the loops in ReleaseAll, a failing light is left in the list.
        Dim index As Integer = _lights.Count - 1
        While index >= 0
            Try
                SetChargeAttackTurnLimit(_lights(index), value)
            Catch ex As Exception
            End Try
            index -= 1
        End While
    End Sub

    ''' <summary>
    ''' Called from ReleaseAll with 1. Failures in either loop are ignored and do not remove any
    ''' item here.
    ''' </summary>
    Private Shared Sub FadeEmitters(Optional value As Double = 1)

        Dim lightIndex As Integer = _lights.Count - 1
        While lightIndex >= 0

            Try
                _lights(lightIndex).UpdateCrowdState(value)

            Catch ex As Exception
            End Try

            lightIndex -= 1
        End While

        Dim itemIndex As Integer = CountImpactPushes(_brItems) - 1
        While itemIndex >= 0
            Try
                UpdateImpactPush(_brItems(itemIndex))
            Catch ex As Exception
            End Try

            itemIndex -= 1
        End While

        ' Invalid items are removed only after the loop, so every item gets UpdateImpactPush this pass.
        RemoveInvalid(_brItems)
    End Sub

    Public Shared Function CreateBlip(position As GTA.Math.Vector3) As GTA.Blip
        ' X and Y go through ToFloatArg, while Z is passed as a plain Single from CSng.
        Return GTA.Native.Function.Call(Of GTA.Blip)(CType(6486199071725192374L, GTA.Native.Hash), ToFloatArg(position.X), ToFloatArg(position.Y), CSng(position.Z))
    End Function

End Class
End Namespace
