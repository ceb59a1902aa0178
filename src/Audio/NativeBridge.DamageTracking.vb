' Keeps shared lists of damage records, ragdoll blocks and ped entries, and applies vehicle damage
' through sound calls, health setters and a final zero-health check. The register-style methods
' look up an existing entry for the entity before appending, so a repeat call for the same subject
' or ped does not add a second entry. A Pacer held in _profileSource is created lazily by
' ReadStateValue and then configured by SetStateValue. MeasureFrameDelta samples the game frame
' counter at most once per second. The remaining small Friend functions wrap casts, native
' argument conversions, string-table lookups and file system calls for use elsewhere in the class.
Namespace Audio
Partial Public Class NativeBridge

    ''' <summary>
    ''' Appended to by AddDamageRecord, which adds a record only when FindItem finds none for the
    ''' subject.
    ''' </summary>
    Private Shared _damageRecords As List(Of DamageRecord)

    ''' <summary>
    ''' Holds a Pacer once ReadStateValue has run; it is typed Object, so each use casts it back to
    ''' Pacer.
    ''' </summary>
    Private Shared _profileSource As Object

    ''' <summary>
    ''' A record is built only when FindItem returns Nothing for the subject. A repeat call for a
    ''' tracked subject is ignored, and the existing record keeps its old values. The defaults of -1
    ''' for timeoutMs and 0 for amount are copied into the record as given.
    ''' </summary>
    Public Shared Sub AddDamageRecord(ByVal subject As Object, ByVal startValue As Object, ByVal endValue As Object, ByVal speed As Double, ByVal radius As Double, Optional ByVal timeoutMs As Integer = -1, Optional ByVal amount As Integer = 0, Optional ByVal targetPed As GTA.Entity = Nothing)
        Dim record As DamageRecord = FindItem(subject)
        If record Is Nothing Then
            record = New DamageRecord
            record.Subject = subject
            record.Start = startValue
            record.[End] = endValue
            record.Speed = speed
            record.Radius = radius
            record.TimeoutMs = timeoutMs
            record.Amount = amount
            record.TargetPed = targetPed
            ' StartDamageRecord runs on the filled record before the record is added to the list.
            StartDamageRecord(record)
            _damageRecords.Add(record)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing unless the object passes DoesEntityExist and is a vehicle entity. Damage amounts of
    ''' zero or less skip that kind of damage.
    ''' </summary>
    Public Shared Sub ApplyVehicleDamage(ByVal vehicleObject As Object, Optional ByVal engineDamage As Integer = 0, Optional ByVal tankDamage As Short = 0, Optional ByVal bodyDamage As Short = 0)

        Dim model As GTA.Model
        Dim vehicle As GTA.Vehicle
        Dim matched As Boolean

        If Not DoesEntityExist(vehicleObject) Then
            Exit Sub
        End If

        If Not IsVehicleEntity(vehicleObject) Then
            Exit Sub
        End If

        ' The first sound string depends on the vehicle kind. Helicopters and boats match
        ' directly, and any other vehicle matches only if IsLedgeReachable succeeds with 2.0 and
        ' 0.5.
        model = GetEntityModel(vehicleObject)
        If model.IsHelicopter Then
            matched = True
        Else
            model = GetEntityModel(vehicleObject)
            If model.IsBoat Then
                matched = True
            Else
                matched = IsLedgeReachable(vehicleObject, 2.0, GTA.IntersectOptions.Everything, 0.5)
            End If
        End If

        If matched Then
            PlayEntitySound(-1, Localization.StringTable.GetString(25378), vehicleObject, "")
        Else
            PlayEntitySound(-1, Localization.StringTable.GetString(25332), vehicleObject, "")
        End If

        ' This second sound plays in every case, after the kind-specific one.
        PlayEntitySound(-1, Localization.StringTable.GetString(25408), vehicleObject, GetText(25422))

        ' Each damage kind subtracts from current health. For example, engine health 1000 with
        ' engineDamage 250 is set to 750.
        If engineDamage > 0 Then
            vehicle = CType(vehicleObject, GTA.Vehicle)
            SetVehicleEngineHealth(vehicle, vehicle.EngineHealth - engineDamage)
        End If

        ' PetrolTankHealth is reduced in place by the Short amount.
        If tankDamage > 0 Then
            vehicle = CType(vehicleObject, GTA.Vehicle)
            vehicle.PetrolTankHealth -= tankDamage
        End If

        ' Body damage goes through entity health, which the zero-health check below reads.
        If bodyDamage > 0 Then
            vehicle = CType(vehicleObject, GTA.Vehicle)
            SetEntityHealth(vehicle, GetEntityHealth(vehicle) - bodyDamage)
        End If

        ' The check runs even when no damage was given, so a vehicle already at zero health goes
        ' to SetVehicleFlag again.
        If GetEntityHealth(vehicleObject) <= 0 Then
            SetVehicleFlag(CType(vehicleObject, GTA.Vehicle), False, True)
        End If

    End Sub

    ''' <summary>
    ''' Plays one entity sound with fixed string-table text and skips all the entity checks used by
    ''' ApplyVehicleDamage.
    ''' </summary>
    Public Shared Sub ReportVehicleEvent(ByVal vehicleObject As Object)
        PlayEntitySound(-1, GetText(25452), vehicleObject, GetText(25484))
    End Sub

    ''' <summary>
    ''' Returns the first named position that is non-zero and differs from the entity's own
    ''' position. If IsEntityAProp fails or no name qualifies, the entity position is returned.
    ''' </summary>
    Public Shared Function BuildStatusLines(ByVal entityObject As Object) As Object

        Dim names As List(Of String)
        Dim candidate As GTA.Math.Vector3,
            position As GTA.Math.Vector3

        ' The entity position is read first. It is the result for non-props and whenever no name
        ' gives a usable point.
        position = GetEntityPosition(entityObject)

        If IsEntityAProp(entityObject) Then

            ' List order is the priority order: the first of these 19 names to give a usable
            ' position is returned.
            names = New List(Of String)
            names.Add(Localization.StringTable.GetString(25524))
            names.Add(CStr(GetText(25540)))
            names.Add(Localization.StringTable.GetString(25560))
            names.Add(Localization.StringTable.GetString(25588))
            names.Add(CStr(GetText(25616)))
            names.Add(CStr(GetText(25644)))
            names.Add(CStr(GetText(25672)))
            names.Add(CStr(GetText(25690)))
            names.Add(CStr(GetText(25708)))
            names.Add(CStr(GetText(25728)))
            names.Add(CStr(GetText(25748)))
            names.Add(Localization.StringTable.GetString(25768))
            names.Add(CStr(GetText(25788)))
            names.Add(CStr(GetText(25800)))
            names.Add(CStr(GetText(25820)))
            names.Add(CStr(GetText(25842)))
            names.Add(CStr(GetText(25864)))
            names.Add(CStr(GetText(25876)))
            names.Add(CStr(GetText(25900)))

            For Each name As String In names
                candidate = GetNamedBonePosition(entityObject, name)
                ' A zero vector counts as no position for that name, and a point equal to the
                ' entity position is skipped. For example, if the first name gives zero and the
                ' second gives a distinct point, the second is returned.
                If candidate <> GetZeroVector() AndAlso VectorsNotEqual(candidate, position) Then
                    position = candidate
                    Exit For
                End If
            Next

        End If

        Return position

    End Function

    ''' <summary>
    ''' Records a living ped that is not already ragdolling. A ped already in _itemRecords has
    ''' BlockRagdoll called again, a new ped gets a fresh RagdollBlock, and both have StartTime
    ''' reset to now.
    ''' </summary>
    Public Shared Sub TrackRagdoll(ByVal pedObject As Object)

        Dim entry As RagdollBlock

        ' Any exception, such as a failed cast for a non-ped object, is swallowed, so the caller
        ' never sees an error from this method.
        Try

            If CType(pedObject, GTA.Ped).IsRagdoll Then
                Exit Sub
            End If

            If Not CType(pedObject, GTA.Entity).IsAlive Then
                Exit Sub
            End If

            entry = Nothing

            ' Linear search by ObjectsEqual; the first matching entry is reused.
            For Each candidate As RagdollBlock In _itemRecords
                If ObjectsEqual(candidate.Ped, pedObject) Then
                    entry = candidate
                    Exit For
                End If
            Next

            If entry IsNot Nothing Then
                entry.BlockRagdoll()
            Else
                entry = New RagdollBlock(CType(pedObject, GTA.Ped))
                _itemRecords.Add(entry)
            End If

            entry.StartTime = GetNow()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns False when the ped has no current vehicle passing DoesEntityExist. For the six models
    ''' below, the first hash that matches decides, and the result is whether the ped is not in that
    ''' model's excluded seat. Any other model returns True.
    ''' </summary>
    Public Shared Function IsPedInSpecialVehicle(ByVal pedObject As Object) As Boolean

        Dim firstModel As GTA.Model, secondModel As GTA.Model, vehicleModel As GTA.Model

        If Not DoesEntityExist(GetPedCurrentVehicle(pedObject)) Then
            Return False
        End If

        ' Both comparison models are built from string-table names before any check runs, even
        ' when an earlier hash decides the result.
        firstModel = New GTA.Model(CStr(GetText(25928)))
        secondModel = New GTA.Model(CStr(GetText(23452)))

        vehicleModel = GetEntityModel(GetPedCurrentVehicle(pedObject))
        ' For the first three models only LeftRear is excluded. A ped in LeftRear of this model
        ' gets False, and any other seat gets True.
        If vehicleModel.Hash = &H83051506 Then
            Return GetSeatIndex(pedObject) <> GTA.VehicleSeat.LeftRear
        End If

        vehicleModel = CType(GetPedCurrentVehicle(pedObject), GTA.Entity).Model
        If vehicleModel.Hash = 1180875963 Then
            Return GetSeatIndex(pedObject) <> GTA.VehicleSeat.LeftRear
        End If

        vehicleModel = GetEntityModel(CType(pedObject, GTA.Ped).CurrentVehicle)
        If vehicleModel.Hash = firstModel.Hash Then
            Return GetSeatIndex(pedObject) <> GTA.VehicleSeat.LeftRear
        End If

        vehicleModel = GetEntityModel(CType(pedObject, GTA.Ped).CurrentVehicle)
        ' From here on the excluded seat is ExtraSeat5 instead of LeftRear.
        If vehicleModel.Hash = &H9114EADA Then
            Return GetSeatIndex(pedObject) <> GTA.VehicleSeat.ExtraSeat5
        End If

        vehicleModel = GetEntityModel(CType(pedObject, GTA.Ped).CurrentVehicle)
        If vehicleModel.Hash = 2071877360 Then
            Return GetSeatIndex(pedObject) <> GTA.VehicleSeat.ExtraSeat5
        End If

        vehicleModel = GetEntityModel(GetPedCurrentVehicle(pedObject))
        If vehicleModel.Hash = secondModel.Hash Then
            Return GetSeatIndex(pedObject) <> GTA.VehicleSeat.ExtraSeat5
        End If

        ' Reached only when none of the six hashes matches, so every seat in any other model
        ' counts.
        Return True

    End Function

    ''' <summary>
    ''' Calls MonitorPedEntry on each ped entry. When that call throws, the entry has
    ''' RestorePedEntryEvents called and is removed from _pedEntries.
    ''' </summary>
    Private Shared Sub PruneEntries()

        Dim index As Short

        ' Walking from the last index down means RemoveAt only shifts entries already visited, so
        ' no entry is skipped.
        For index = CShort(CountPedEntries(_pedEntries) - 1) To 0 Step -1

            Try

                MonitorPedEntry(_pedEntries(index))

            Catch ex As Exception

                RestorePedEntryEvents(_pedEntries(index))
                _pedEntries.RemoveAt(index)

            End Try

        Next

    End Sub

    ''' <summary>
    ''' Returns the first entry whose Ped matches by ObjectsEqual, or Nothing when there is no
    ''' match.
    ''' </summary>
    Public Shared Function FindPedEntry(ByVal pedObject As Object) As PedEntry

        Dim result As PedEntry = Nothing

        For Each entry As PedEntry In _pedEntries
            If ObjectsEqual(entry.Ped, pedObject) Then
                result = entry
                Exit For
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' A ped that fails DoesEntityExist or IsEntityAPed is ignored. A known ped only has its start time
    ''' refreshed; otherwise a new entry is appended.
    ''' </summary>
    Public Shared Sub RegisterPed(ByVal pedObject As Object)

        Dim entry As PedEntry

        If Not DoesEntityExist(pedObject) Then
            Exit Sub
        End If

        If Not IsEntityAPed(pedObject) Then
            Exit Sub
        End If

        entry = CType(LookupPedEntry(CType(pedObject, GTA.Ped)), PedEntry)

        If entry IsNot Nothing Then
            ' Refreshing StartTime keeps the existing entry instead of appending a second one for
            ' the same ped.
            entry.StartTime = GetNow()
        Else
            entry = New PedEntry(CType(pedObject, GTA.Ped))
            _pedEntries.Add(entry)
        End If

    End Sub

    ''' <summary>
    ''' The first call only creates the Pacer and returns value unchanged. Later calls pass value by
    ''' reference to Pacer.Update and return whatever value holds afterwards.
    ''' </summary>
    Public Shared Function ReadStateValue(ByRef value As Integer) As Integer

        If _profileSource IsNot Nothing Then
            CType(_profileSource, Pacer).Update(value)
        Else
            _profileSource = New Pacer()
        End If

        Return value

    End Function

    ''' <summary>
    ''' ReadStateValue must have run first, since only it creates the Pacer. A value of -1 or below
    ''' leaves the Pacer disabled while Count still receives the value, and 0 or above enables it.
    ''' </summary>
    Public Shared Sub SetStateValue(ByVal value As Integer)

        CType(_profileSource, Pacer).Enabled = value > -1
        CType(_profileSource, Pacer).Count = value

    End Sub

    ''' <summary>
    ''' Returns the number of frames counted between the last two samples. A new sample is taken
    ''' only after more than 1000 ms; for example, a count of 5000 followed by 5060 gives 60.
    ''' Between samples, the stored FrameDelta is returned unchanged.
    ''' </summary>
    Private Shared Function MeasureFrameDelta() As Double

        Dim frame, delta As Double,
            currentTime As Date,
            elapsed As TimeSpan

        currentTime = GetNow()
        elapsed = currentTime.Subtract(_lastSampleTime)

        If elapsed.TotalMilliseconds > 1000 Then
            _lastSampleTime = GetNow()
            frame = GTA.Native.[Function].Call(Of Long)(GTA.Native.Hash.GET_FRAME_COUNT)
            delta = frame - _lastFrameValue
            _lastFrameValue = frame
            FrameDelta = delta
        End If

        Return FrameDelta

    End Function

    Friend Shared Sub ReloadConfig()
        Global.k.Bootstrap.Reload()
    End Sub

    Friend Shared Function GetNow() As Date
        GetNow = Now()
    End Function

    Friend Shared Function GetZeroVector() As GTA.Math.Vector3
        GetZeroVector = GTA.Math.Vector3.Zero
    End Function

    ''' <summary>
    ''' Returns the string-table entry as Object, so callers use CStr where they need a String.
    ''' </summary>
    Friend Shared Function GetText(ByVal o As Integer) As Object
        GetText = Localization.StringTable.GetString(o)
    End Function

    ''' <summary>
    ''' IsHostMissing and GetHost both read _profileTarget, and the DirectCast in GetHost expects it
    ''' to hold a NativeBridge.
    ''' </summary>
    Friend Shared Function IsHostMissing() As Boolean
        IsHostMissing = _profileTarget Is Nothing
    End Function

    Friend Shared Function GetHost() As NativeBridge
        GetHost = DirectCast(_profileTarget, NativeBridge)
    End Function

    Friend Shared Function DirectoryExists(o As Object) As Boolean
        DirectoryExists = IO.Directory.Exists(CStr(o))
    End Function

    Friend Shared Function CreateDirectory(o As Object) As Object
        CreateDirectory = IO.Directory.CreateDirectory(CStr(o))
    End Function

    ''' <summary>
    ''' Uses the Visual Basic string comparison, which returns negative, zero or positive. When
    ''' textCompare is True, the strings are compared as text, ignoring case.
    ''' </summary>
    Friend Shared Function CompareStrings(o As Object, other As Object, textCompare As Boolean) As Integer
        CompareStrings = Microsoft.VisualBasic.CompilerServices.Operators.CompareString(CStr(o), CStr(other), textCompare)
    End Function

    Friend Shared Function WrapDefaultArg() As Object
        WrapDefaultArg = GetScriptName()
    End Function

    ''' <summary>
    ''' These To...Arg wrappers convert values into GTA.Native.InputArgument, boxed as Object, for
    ''' building the argument arrays passed to CallNative.
    ''' </summary>
    Friend Shared Function ToPedArg(o As Object) As Object
        ToPedArg = CType(CType(o, GTA.Ped), GTA.Native.InputArgument)
    End Function

    Friend Shared Function ToIntArg(o As Integer) As Object
        ToIntArg = CType(o, GTA.Native.InputArgument)
    End Function

    Friend Shared Function ToShortArg(o As Short) As Object
        ToShortArg = CType(o, GTA.Native.InputArgument)
    End Function

    Friend Shared Function ToInt(o As Object) As Integer
        ToInt = GetEntityValue(o)
    End Function

    Friend Shared Function GetDistance(o As GTA.Math.Vector3, other As GTA.Math.Vector3) As Single
        GetDistance = GTA.World.GetDistance(o, other)
    End Function

    Friend Shared Function ToEntityArg(o As Object) As Object
        ToEntityArg = CType(CType(o, GTA.Entity), GTA.Native.InputArgument)
    End Function

    Friend Shared Function ToFloatArg(o As Single) As Object
        ToFloatArg = CType(o, GTA.Native.InputArgument)
    End Function

    Friend Shared Function AreSameEntity(o As Object, other As Object) As Boolean
        ' Both values are cast to GTA.Entity and compared with the entity = operator.
        AreSameEntity = CType(o, GTA.Entity) = CType(other, GTA.Entity)
    End Function

    Friend Shared Function GetPlayer() As Object
        GetPlayer = GTA.Game.Player
    End Function

    Friend Shared Sub ClearIntList(o As Object)
        CType(o, List(Of Integer)).Clear()
    End Sub

    Friend Shared Function CountIntList(o As Object) As Integer
        CountIntList = CType(o, List(Of Integer)).Count
    End Function

    Friend Shared Sub CallNative(o As GTA.Native.Hash, args As Object)
        ' args must be an InputArgument array, or the cast throws before the native is called.
        GTA.Native.[Function].Call(o, CType(args, GTA.Native.InputArgument()))
    End Sub

    Friend Shared Function ToBoolArg(o As Boolean) As Object
        ToBoolArg = CType(o, GTA.Native.InputArgument)
    End Function

    Friend Shared Sub YieldScript()
        GTA.Script.Yield()
    End Sub

    Friend Shared Sub ClearPedRecordList(o As Object)
        CType(o, List(Of EffectDescriptor)).Clear()
    End Sub

End Class
End Namespace
