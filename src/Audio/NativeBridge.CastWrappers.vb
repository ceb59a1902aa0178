' Adapts callers that hold game, camera, weapon, list and menu objects as plain Object to the
' typed members of the game scripting API they need. Each of these thin wrappers casts with
' DirectCast or forwards to another NativeBridge helper. Two data classes follow: PedRecord holds
' per-ped integer lists, and ActorRecord tracks one positional sound clip. ActorRecord picks its
' backend from the shared NativeBridge.CurrentState: a media player, an AudioClip queue or an
' external ScriptHost entity. Its constructor may first reload CurrentState from an INI file when
' NativeBridge._actorBusy is set, then calls PlayClip, which adds the record to
' NativeBridge.ActiveSounds unless an exception interrupts it.
Imports GTA
Imports GTA.Math
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA.Native
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports App.Ini
Imports Scripts2

Namespace Audio
Partial Public Class NativeBridge
    ''' <summary>
    ''' DirectCast throws InvalidCastException when the argument is not a Ped, and a Nothing
    ''' argument casts through and then fails on the member call. The wrappers below that DirectCast
    ''' their Object arguments behave the same way.
    ''' </summary>
    Friend Shared Function PedBoneIndex(ped As Object, bone As Bone) As Integer
        Return DirectCast(ped, Ped).GetBoneIndex(bone)
    End Function
    ''' <summary>
    ''' The boneIndex argument can come from PedBoneIndex, which turns a Bone into the integer index
    ''' this call expects.
    ''' </summary>
    Friend Shared Sub AttachEntityTo(entity As Object, target As Object, boneIndex As Integer, offset As Vector3, rotation As Vector3)
        DirectCast(entity, Entity).AttachTo(DirectCast(target, Entity), boneIndex, offset, rotation)
    End Sub
    Friend Shared Function IsEntityVisible2(entity As Object) As Boolean
        Return DirectCast(entity, Entity).IsVisible
    End Function
    Friend Shared Sub SetEntityRotation(entity As Object, rotation As Vector3)
        DirectCast(entity, Entity).Rotation = rotation
    End Sub
    Friend Shared Sub AttachCameraTo(camera As Object, target As Object, offset As Vector3)
        DirectCast(camera, Camera).AttachTo(DirectCast(target, Entity), offset)
    End Sub
    Friend Shared Function GetRelativeRightVector() As Vector3
        Return Vector3.RelativeRight
    End Function
    Friend Shared Sub SetCameraDirection(camera As Object, direction As Vector3)
        DirectCast(camera, Camera).Direction = direction
    End Sub
    Friend Shared Sub SetRenderingCamera(camera As Object)
        World.RenderingCamera = DirectCast(camera, Camera)
    End Sub
    Friend Shared Sub DestroyCamera(camera As Object)
        DirectCast(camera, Camera).Destroy()
    End Sub
    Friend Shared Function IsSet(entity As Object) As Boolean
        Return IsEntityValid2(entity)
    End Function
    ''' <summary>
    ''' System.Math.Min on Single returns NaN if either argument is NaN, so a NaN input propagates
    ''' instead of being clamped away. MaxFloat behaves the same.
    ''' </summary>
    Friend Shared Function MinFloat(first As Single, second As Single) As Single
        Return System.Math.Min(first, second)
    End Function
    Friend Shared Function MaxFloat(first As Single, second As Single) As Single
        Return System.Math.Max(first, second)
    End Function
    Friend Shared Sub ShakeCamera(camera As Object, shake As CameraShake, amplitude As Single)
        DirectCast(camera, Camera).Shake(shake, amplitude)
    End Sub
    Friend Shared Sub ShakeGameplayCamera(shake As CameraShake, amplitude As Single)
        GameplayCamera.Shake(shake, amplitude)
    End Sub
    Friend Shared Sub StopGameplayShaking()
        GameplayCamera.StopShaking()
    End Sub
    Friend Shared Function GetAquaColor() As Color
        Return Color.Aqua
    End Function
    Friend Shared Function GetCurrentWeapon(weapons As Object) As Object
        Return DirectCast(weapons, WeaponCollection).Current
    End Function
    Friend Shared Function GetWeaponModel(weapon As Object) As Model
        Return DirectCast(weapon, Weapon).Model
    End Function
    Friend Shared Function GetNearbyProps(position As Vector3, radius As Single, model As Model) As Object
        Return World.GetNearbyProps(position, radius, model)
    End Function
    Friend Shared Function GetWeaponGroup(weapon As Object) As WeaponGroup
        Return DirectCast(weapon, Weapon).Group
    End Function
    Friend Shared Function GetWantedLevel(player As Object) As Integer
        Return DirectCast(player, Player).WantedLevel
    End Function
    Friend Shared Function IsActiveHandle(ped As Object) As Boolean
        Return IsPedDisabled(ped)
    End Function
    Friend Shared Function MaxInt(first As Integer, second As Integer) As Integer
        Return System.Math.Max(first, second)
    End Function
    ''' <summary>
    ''' Resolution is left entirely to Global.l.TypeResolver.gbl, and GetTypeFromHandle below can
    ''' turn the returned handle into a Type.
    ''' </summary>
    Friend Shared Function GetTypeHandleFromToken(token As Integer) As RuntimeTypeHandle
        Return Global.l.TypeResolver.gbl(token)
    End Function
    Friend Shared Function GetTypeFromHandle(handle As RuntimeTypeHandle) As Type
        Return Type.GetTypeFromHandle(handle)
    End Function
    Friend Shared Function GetObjectValueCopy(value As Object) As Object
        Return value
    End Function
    ''' <summary>
    ''' CTypeDynamic chooses the conversion at run time from targetType, including user-defined
    ''' conversion operators, and throws InvalidCastException when none exists. For example, the
    ''' String "5" with targetType Integer yields the boxed Integer 5.
    ''' </summary>
    Friend Shared Function ChangeObjectType(value As Object, targetType As Type) As Object
        Return CTypeDynamic(value, targetType)
    End Function
    Friend Shared Function IsHandleValid3(handle As Integer) As Boolean
        Return IsHandleValid2(handle)
    End Function
    Friend Shared Function CountFadeControllers(list As Object) As Integer
        Return DirectCast(list, List(Of FadeController)).Count
    End Function
    Friend Shared Sub UpdateFadeController(controller As Object)
        DirectCast(controller, FadeController).Update()
    End Sub
    Friend Shared Function CharToString(value As Char) As Object
        Return CStr(value)
    End Function
    Friend Shared Function GetBoolListCount(list As Object) As Integer
        Return DirectCast(list, List(Of Boolean)).Count
    End Function
    ''' <summary>
    ''' CStr on a Boolean yields "True" or "False" regardless of culture, and the result is returned
    ''' boxed as Object.
    ''' </summary>
    Friend Shared Function BoolToString(value As Boolean) As Object
        Return CStr(value)
    End Function
    Friend Shared Sub RestoreMenuSelection(menu As Object)
        DirectCast(menu, Overlay.Menu).RestoreSelection()
    End Sub
    Friend Shared Function GetNearbyVehicles(position As Vector3, radius As Single) As Object
        Return World.GetNearbyVehicles(position, radius)
    End Function
    Friend Shared Sub SetVehicleEngineHealth(vehicle As Object, health As Single)
        DirectCast(vehicle, Vehicle).EngineHealth = health
    End Sub
    Friend Shared Function GetPetrolTankHealth(vehicle As Object) As Single
        Return DirectCast(vehicle, Vehicle).PetrolTankHealth
    End Function
    Friend Shared Function CreateProp(model As Model, position As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Object
        Return World.CreateProp(model, position, dynamic, placeOnGround)
    End Function
    Friend Shared Sub SetEntityVisible(entity As Object, visible As Boolean)
        DirectCast(entity, Entity).IsVisible = visible
    End Sub
    ''' <summary>
    ''' List.RemoveAt shifts every later entry down by one, so several removals by index must run
    ''' from the highest index downward. An index outside 0 to Count-1 throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Friend Shared Sub RemoveActiveEntryAt(list As Object, index As Integer)
        DirectCast(list, List(Of ActiveEntry)).RemoveAt(index)
    End Sub
    Friend Shared Sub ClearActiveEntryList(list As Object)
        DirectCast(list, List(Of ActiveEntry)).Clear()
    End Sub
    Friend Shared Sub ApplyEntityForce(entity As Object, force As Vector3)
        DirectCast(entity, Entity).ApplyForce(force)
    End Sub
    Friend Shared Sub OpenMediaFile(host As Object, value As Object)
        DirectCast(host, ScriptHost).LoadMediaFile(DirectCast(value, String))
    End Sub
    Friend Shared Function AddMediaHost(entity As Object) As Object
        Return AddEntity(entity)
    End Function
    ''' <summary>
    ''' CSng parses with the current culture's number format, so the same text can give different
    ''' values under different regional settings. Non-numeric text throws InvalidCastException.
    ''' </summary>
    Friend Shared Function ParseSingle(value As Object) As Single
        Return CSng(DirectCast(value, String))
    End Function
    Friend Shared Sub ClearAroundPosition(position As Vector3, delay As Double)
        SetPositionDelayed(position, delay)
    End Sub
    Friend Shared Function GetStackFrames(trace As Object) As Object
        Return DirectCast(trace, StackTrace).GetFrames()
    End Function
    Friend Shared Function StackFrameToString(frame As Object) As Object
        Return DirectCast(frame, StackFrame).ToString()
    End Function
    Friend Shared Sub StartDamageRecord(record As Object)
        DirectCast(record, DamageRecord).ResetTimer()
    End Sub
    Friend Shared Sub PlayEntitySound(kind As Integer, first As Object, second As Object, third As Object)
        StartAnimationTask(kind, first, second, third)
    End Sub
    Friend Shared Sub SetVehicleFlag(entity As Object, first As Boolean, second As Boolean)
        SetFlag(entity, first, second)
    End Sub
    Friend Shared Function GetNamedBonePosition(entity As Object, target As Object) As Vector3
        Return GetEntityOffsetFromObject(entity, target)
    End Function
    Friend Shared Function GetSeatIndex(ped As Object) As VehicleSeat
        Return DirectCast(ped, Ped).SeatIndex
    End Function
    Friend Shared Function CountPedEntries(list As Object) As Integer
        Return DirectCast(list, List(Of PedEntry)).Count
    End Function
    Friend Shared Sub MonitorPedEntry(entry As Object)
        DirectCast(entry, PedEntry).MonitorEvents()
    End Sub
    Friend Shared Sub RestorePedEntryEvents(entry As Object)
        DirectCast(entry, PedEntry).RestorePermanentEvents()
    End Sub
    Friend Shared Function LookupPedEntry(ped As Object) As Object
        Return FindPedEntry(ped)
    End Function

    ''' <summary>
    ''' All four lists start empty rather than Nothing, so callers can Add to them or read Count
    ''' without a null check.
    ''' </summary>
    Public Class PedRecord
        Public Target As Object = Nothing
        Public Index As Integer
        Public Ids As List(Of Integer) = New List(Of Integer)
        Public Keys As List(Of Integer) = New List(Of Integer)
        Public Tags As List(Of Integer) = New List(Of Integer)
        Public Codes As List(Of Integer) = New List(Of Integer)
        Public IsReady As Boolean = False
    End Class

    Partial Public Class ActorRecord
        Public Player As Object = Nothing
        Public Queue As Object = Nothing
        Public Entity As Object = Nothing
        Public IsPaused As Boolean = False
        ''' <summary>
        ''' This is the gain passed to the backend: the requested volume multiplied by
        ''' ComputeAttenuation(), set in PlayClip.
        ''' </summary>
        Private _gain As Double
        Public _source As Object
        Public IsLoaded As Boolean = False
        Public IsPlaying As Boolean = False
        Public IsEnabled As Boolean = False
        Public Duration As Double = 0
        Public Event Completed As EventHandler
        Private _isDisposed As Boolean = True
        Private _lastPosition As TimeSpan
        Private _startedAt As Date
        Public Position As Vector3
        ''' <summary>
        ''' The default matches PlayClip's maxDistance default of 150, and PlayClip overwrites it on
        ''' every call.
        ''' </summary>
        Public Range As Double = 150
        Public Tag As Object = Nothing
        Public IsEnabled2 As Boolean = False
        Public IsFaded As Boolean = False

        ''' <summary>
        ''' Only the External state reads a live value, taken from Entity through ReadSourceValue.
        ''' The MediaPlayer, NAudio and any other state report 1 whatever gain was applied.
        ''' </summary>
        Public Function GetVolume() As Double
            Dim result As Double
            If NativeBridge.CurrentState = PlaybackState.MediaPlayer Then
                result = 1
            ElseIf NativeBridge.CurrentState = PlaybackState.NAudio Then
                result = 1
            ElseIf NativeBridge.CurrentState = PlaybackState.External Then
                result = ReadSourceValue(Entity)
            Else
                result = 1
            End If
            Return result
        End Function

        ''' <summary>
        ''' Only the External state forwards the volume, to Entity through WriteSourceValue. In
        ''' every other state the call has no effect.
        ''' </summary>
        Public Sub ApplyVolume(volume As Double)
            If NativeBridge.CurrentState = PlaybackState.MediaPlayer Then
                Return
            End If
            If NativeBridge.CurrentState = PlaybackState.NAudio Then
                Return
            End If
            If NativeBridge.CurrentState = PlaybackState.External Then
                WriteSourceValue(Entity, volume)
            End If
        End Sub

        ''' <summary>
        ''' Source, pause flag, position, gain and range are overwritten before any backend is
        ''' touched. For example, with volume 0.5 and ComputeAttenuation() returning 0.8, _gain
        ''' becomes 0.4.
        ''' </summary>
        Public Sub PlayClip(fileName As String, location As Vector3, Optional paused As Boolean = False, Optional volume As Double = 1, Optional maxDistance As Double = 150)
            _source = fileName
            IsPaused = paused
            Position = location
            _gain = volume * ComputeAttenuation()
            Range = maxDistance
            If NativeBridge.CurrentState = PlaybackState.MediaPlayer Then
                ' An existing player is only stopped here. Opening the file and setting the gain
                ' happen only in the branch that first creates the player.
                If Player IsNot Nothing Then
                    StopPlayer(Player)
                Else
                    Player = NewPlayer()
                    ' UriKind.Relative makes the Uri constructor throw UriFormatException for an
                    ' absolute path. This line is outside the Try, so that exception reaches the
                    ' caller.
                    OpenMedia(Player, New Uri(DirectCast(_source, String), UriKind.Relative))
                    SetPlayerVolume(Player, _gain)
                End If
            ElseIf NativeBridge.CurrentState = PlaybackState.NAudio Then
                If Queue Is Nothing Then
                    Queue = New AudioClip(DirectCast(_source, String))
                    ' If the clip is not active, Queue is reset to Nothing so the next PlayClip
                    ' call builds a new AudioClip instead of calling Stop3 on this one.
                    If DirectCast(Queue, AudioClip).IsActive Then
                        SetQueueVolume(Queue, _gain)
                    Else
                        Queue = Nothing
                    End If
                Else
                    DirectCast(Queue, AudioClip).Stop3()
                End If
            End If
            ' Any exception in this block is swallowed. If FindEntity or the volume calls throw,
            ' the record is not added to ActiveSounds and the caller gets no error.
            Try
                If NativeBridge.CurrentState = PlaybackState.External Then
                    If Entity Is Nothing Then
                        Entity = NativeBridge.FindEntity(_source, True)
                        ' If FindEntity returns Nothing, GetVolume throws on the Nothing reference
                        ' and the Catch absorbs it. Otherwise the volume is adjusted only when it
                        ' differs from _gain.
                        If DirectCast(Entity, ScriptHost).GetVolume() <> _gain Then
                            DirectCast(Entity, ScriptHost).AdjustVolume(_gain)
                        End If
                    Else
                        ResetSource(Entity)
                    End If
                End If
                ' This line is reached in every state, so the record is registered even when the
                ' MediaPlayer or NAudio branch set nothing up, for example after the AudioClip
                ' proved inactive.
                NativeBridge.ActiveSounds.Add(Me)
            Catch ex As Exception
            End Try
        End Sub

        Public Sub New(fileName As String, location As Vector3, Optional paused As Boolean = False, Optional volume As Double = 1, Optional maxDistance As Double = 150, Optional loaded As Boolean = False)
            ' The busy flag is cleared before the reload, so the INI read happens once each time
            ' the flag is raised, not on every construction. This must precede PlayClip because
            ' PlayClip chooses its backend from CurrentState.
            If NativeBridge._actorBusy Then
                NativeBridge._actorBusy = False
                ' The current state's integer value is passed as the third argument, and the
                ' integer read back is cast straight to PlaybackState without a range check.
                NativeBridge.CurrentState = CType(New IniFile("", DirectCast(GetCachedState(), String)).ReadInt(Localization.StringTable.GetString(3048), Localization.StringTable.GetString(23538), CInt(NativeBridge.CurrentState), True), PlaybackState)
            End If
            PlayClip(fileName, location, paused, volume, maxDistance)
            ' IsLoaded is assigned only after PlayClip returns, so during construction PlayClip
            ' sees its initial False value.
            IsLoaded = loaded
        End Sub
    End Class
End Class
End Namespace
