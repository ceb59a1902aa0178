' Puts a guard scene into its released state and keeps a menu of settings backed by an INI file.
' PedGuard.RunSequence releases the leader and main peds, takes off their helmets and reports
' their handles to the EventPump held in _cachedTarget. It then snaps the decoy or the enemy,
' whichever is valid, to the leader's head and drops it there, starts effects and timed tracking
' through NativeBridge, and finally sets IsActive. The other PedGuard members are shared one-line
' wrappers that cast Object arguments to scripting API types, so callers must pass the matching
' type or DirectCast throws InvalidCastException. BindingController owns an Overlay.Menu and an
' IniFile, and each Set*Value call registers a SettingEntry, lets SaveEntry adjust it, then adds a
' menu option whose Tag points back to that entry.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports Audio
Imports Localization
Imports k
Imports App.Ini

Namespace Scripts2

    Partial Public Class ScriptHost

        Partial Public Class ActionSettings

            Partial Public Class EventPump

                Partial Public Class PedGuard

                    Friend Shared SharedCache As Object

                    ''' <summary>
                    ''' With skipLeader True the leader's release, helmet removal and handle report
                    ''' are skipped, but _leaderPed is still used later as the attach parent and
                    ''' effect target, so it must still be a valid Ped either way.
                    ''' </summary>
                    Public Sub RunSequence(Optional skipLeader As Boolean = False)

                        'diz q ninguem tirou a picola aqui
                        _isArmed = False

                        If Not skipLeader Then
                            ReleaseHandle(_leaderPed)
                            SetHelmetRemoved(_leaderPed, True)
                            ' _cachedTarget must hold an EventPump. The leader is reported with
                            ' the number pair 31086 and 20178, which differs from the pair used
                            ' for the main ped below.
                            DirectCast(_cachedTarget, EventPump).TryTrackPlayerHandle(GetHandle(_leaderPed), 31086, 20178)
                        End If

                        ReleaseHandle(_mainPed)
                        DirectCast(_mainPed, Ped).RemoveHelmet(True)
                        ' The main ped is always released and reported, with 0 as its first
                        ' number, whatever skipLeader says.
                        DirectCast(_cachedTarget, EventPump).TryTrackPlayerHandle(GetHandle(_mainPed), 0, 39317)

                        'certeza q pode ter um troço valido, seja um ped vivo, seja algum prop.
                        If IsValidEntity(_decoyPed) Then

                            ' The decoy takes priority, and the enemy branch runs only when the
                            ' decoy is not a valid entity. Detaching first means AttachTo starts
                            ' from a free entity, not one already attached elsewhere.
                            DetachEntity(_decoyPed)

                            ' Attaching and then detaching at once leaves the entity free in the
                            ' world at the head-bone pose, offset (0.038, 0.008, 0.085) with
                            ' rotation (180, -90, 140). The enemy branch uses the same pose.
                            AttachEntity(_decoyPed, _leaderPed, DirectCast(_leaderPed, Ped).GetBoneIndex(Bone.SKEL_Head), New Vector3(0.038F, 0.008F, 0.085F), New Vector3(180.0F, -90.0F, 140.0F))

                            DirectCast(_decoyPed, Entity).Detach()

                            ' OffsetPosition serves as both the force vector and the velocity.
                            ' When it is the zero vector, both steps are skipped and the decoy is
                            ' left where it was detached. For example, (0, 0, 5) is applied as a
                            ' force with OffsetRotation, and then the velocity is set to (0, 0,
                            ' 5).
                            If IsDifferent(OffsetPosition, New Vector3()) Then
                                ApplyForce4(_decoyPed, OffsetPosition, OffsetRotation)
                                DirectCast(_decoyPed, Entity).Velocity = OffsetPosition
                            End If

                        ElseIf IsValidEntity(_enemyPed) Then

                            DetachEntity(_enemyPed)

                            AttachEntity(_enemyPed, _leaderPed, GetBoneIndex3(_leaderPed, Bone.SKEL_Head), New Vector3(0.038F, 0.008F, 0.085F), New Vector3(180.0F, -90.0F, 140.0F))

                            DetachEntity(_enemyPed)

                            ' The enemy gets no force. It is killed once it has been placed at the
                            ' head pose.
                            DirectCast(_enemyPed, Ped).Kill()

                        End If

                        ' Runs for the leader whether or not skipLeader was set. The -666 is cast
                        ' directly to ActionMode.
                        NativeBridge.ConfigureEntity(_leaderPed, -1, -1, CType(-666, NativeBridge.ActionMode), True, True, False)

                        ' ApplyEffectValue gets text from StringTable for entries 47790 and 47832,
                        ' a 90-degree Y rotation and unit scales. Its result is then tracked
                        ' against the leader with 1000.
                        NativeBridge.TrackEntity(NativeBridge.ApplyEffectValue(_leaderPed, 24818, StringTable.GetString(47790), ToHash(47832), New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, 90.0F, 0.0F), 1.0, 1.0), _leaderPed, 1000, -1.0, -1.0, True)

                        If IsValidEntity(_decoyPed) Then

                            ' The decoy effect reuses the head-attachment offset and rotation. The
                            ' enemy branch below uses zero vectors and 0.5 as the first scale
                            ' instead.
                            NativeBridge.TrackEntity(NativeBridge.CreateEffectWithRetry(_decoyPed, StringTable.GetString(47790), ToHash(47832), New Vector3(0.038F, 0.008F, 0.085F), New Vector3(180.0F, -90.0F, 140.0F), 1.0, 1.0, False), _decoyPed, 1000, -1.0, -1.0, True)

                            ' The Short argument 10000S selects the three-argument TrackEntity
                            ' overload, not the effect form used above.
                            NativeBridge.TrackEntity(_decoyPed, 10000S, True)

                        ElseIf IsValidEntity(_enemyPed) Then

                            ' ToHash(47790) returns StringTable.GetString(47790), so this passes
                            ' the same text as the decoy branch.
                            NativeBridge.TrackEntity(NativeBridge.CreateEffectWithRetry(_enemyPed, ToHash(47790), ToHash(47832), New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, 0.0F, 0.0F), 0.5, 1.0, False), _enemyPed, 1000, -1.0, -1.0, True)

                            NativeBridge.TrackEntity(_enemyPed, 10000S, True)

                        End If

                        ' The main ped gets this tracking in every path, including when neither
                        ' the decoy nor the enemy is valid.
                        NativeBridge.TrackEntity(_mainPed, 10000S, True)

                        ' Set only after every earlier step has finished, so if a cast or call
                        ' above throws, IsActive keeps its previous value.
                        IsActive = True

                    End Sub

                    ''' <summary>
                    ''' Does nothing itself and only delegates to Bootstrap.gbi.
                    ''' </summary>
                    Friend Shared Sub ResetState()
                        Bootstrap.gbi()
                    End Sub

                    Friend Shared Function GetModel(target As Object) As Model
                        Return DirectCast(target, Entity).Model
                    End Function

                    Friend Shared Function CreatePed(pedModel As Model, position As Vector3) As Object
                        Return World.CreatePed(pedModel, position)
                    End Function

                    Friend Shared Sub Wait(milliseconds As Integer)
                        Script.Wait(milliseconds)
                    End Sub

                    Friend Shared Function IsValidEntity(target As Object) As Boolean
                        Return NativeBridge.IsEntityValid(target)
                    End Function

                    ''' <summary>
                    ''' The result is an InputArgument boxed as Object, ready to be placed in the
                    ''' array that CallNative expects.
                    ''' </summary>
                    Friend Shared Function ToNativeBool(value As Boolean) As Object
                        Return CType(value, InputArgument)
                    End Function

                    ''' <summary>
                    ''' arguments must really be an InputArgument() array, for example one built
                    ''' from the *ToArgument wrappers. Any other object throws InvalidCastException.
                    ''' </summary>
                    Friend Shared Sub CallNative(nativeHash As Hash, arguments As Object)
                        [Function].Call(nativeHash, DirectCast(arguments, InputArgument()))
                    End Sub

                    Friend Shared Function CreateProp(propModel As Model, position As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Object
                        Return World.CreateProp(propModel, position, dynamic, placeOnGround)
                    End Function

                    Friend Shared Sub DeleteEntity(target As Object)
                        DirectCast(target, Entity).Delete()
                    End Sub

                    Friend Shared Function GetRelativeFront() As Vector3
                        Return Vector3.RelativeFront
                    End Function

                    Friend Shared Function ScaleVector(vector As Vector3, factor As Single) As Vector3
                        Return vector * factor
                    End Function

                    Friend Shared Sub AttachEntity(target As Object, parent As Object, boneIndex As Integer, position As Vector3, rotation As Vector3)
                        DirectCast(target, Entity).AttachTo(DirectCast(parent, Entity), boneIndex, position, rotation)
                    End Sub

                    ''' <summary>
                    ''' Returns the StringTable text for id, typed as Object, not a computed hash
                    ''' value.
                    ''' </summary>
                    Friend Shared Function ToHash(id As Integer) As Object
                        Return StringTable.GetString(id)
                    End Function

                    Friend Shared Function PedToArgument(target As Object) As Object
                        Return CType(DirectCast(target, Ped), InputArgument)
                    End Function

                    Friend Shared Function IntToArgument(value As Integer) As Object
                        Return CType(value, InputArgument)
                    End Function

                    Friend Shared Function DoubleToArgument(value As Double) As Object
                        Return CType(value, InputArgument)
                    End Function

                    ''' <summary>
                    ''' value must be a String at run time. A boxed number or any other type fails
                    ''' the DirectCast.
                    ''' </summary>
                    Friend Shared Function StringToArgument(value As Object) As Object
                        Return CType(DirectCast(value, String), InputArgument)
                    End Function

                    Friend Shared Function GetBoneIndex3(target As Object, pedBone As Bone) As Integer
                        Return DirectCast(target, Ped).GetBoneIndex(pedBone)
                    End Function

                    ''' <summary>
                    ''' Expects the ped's Tasks object, not the Ped itself.
                    ''' </summary>
                    Friend Shared Sub ClearTasks(pedTasks As Object)
                        DirectCast(pedTasks, GTA.Tasks).ClearAllImmediately()
                    End Sub

                    Friend Shared Function GetPlayer() As Object
                        Return Game.Player
                    End Function

                    ''' <summary>
                    ''' owner must be a Player, such as the value returned by GetPlayer.
                    ''' </summary>
                    Friend Shared Function GetCharacter(owner As Object) As Object
                        Return DirectCast(owner, Player).Character
                    End Function

                    Friend Shared Function CompareEntities(first As Object, second As Object) As Boolean
                        Return NativeBridge.IsSameEntity(first, second)
                    End Function

                    Friend Shared Sub KillPed(target As Object)
                        DirectCast(target, Ped).Kill()
                    End Sub

                    Friend Shared Function GetVisible(target As Object) As Boolean
                        Return DirectCast(target, Entity).IsVisible
                    End Function

                    Friend Shared Sub SetVisible(target As Object, visible As Boolean)
                        DirectCast(target, Entity).IsVisible = visible
                    End Sub

                    Friend Shared Sub SetAlpha(target As Object, alphaValue As Integer)
                        DirectCast(target, Entity).Alpha = alphaValue
                    End Sub

                    Friend Shared Sub ReleaseEntity(target As Object)
                        NativeBridge.SetEntityBlipFlash(target)
                    End Sub

                    Friend Shared Sub RunTask(target As Object, first As Object, second As Object, amount As Double)
                        NativeBridge.SetPedStat(target, first, second, amount)
                    End Sub

                    Friend Shared Sub SetBlockEvents(target As Object, block As Boolean)
                        DirectCast(target, Ped).BlockPermanentEvents = block
                    End Sub

                    ''' <summary>
                    ''' Local wall-clock time, not game time.
                    ''' </summary>
                    Friend Shared Function GetNow() As DateTime
                        Return Now
                    End Function

                    Friend Shared Sub ReleaseHandle(target As Object)
                        NativeBridge.ResetPedState3(target)
                    End Sub

                    Friend Shared Sub SetHelmetRemoved(target As Object, instantly As Boolean)
                        DirectCast(target, Ped).RemoveHelmet(instantly)
                    End Sub

                    Friend Shared Function GetHandle(target As Object) As Integer
                        Return DirectCast(target, Entity).Handle
                    End Function

                    Friend Shared Sub DetachEntity(target As Object)
                        DirectCast(target, Entity).Detach()
                    End Sub

                    ''' <summary>
                    ''' Compares components exactly, with no tolerance, so (0, 0, 0.0001) counts as
                    ''' different from the zero vector.
                    ''' </summary>
                    Friend Shared Function IsDifferent(first As Vector3, second As Vector3) As Boolean
                        Return first <> second
                    End Function

                    Friend Shared Sub ApplyForce4(target As Object, direction As Vector3, rotation As Vector3)
                        DirectCast(target, Entity).ApplyForce(direction, rotation)
                    End Sub

                End Class

            End Class

        End Class

        Partial Public Class BindingController

            ''' <summary>
            ''' Holds the Overlay.Menu that the constructor creates. Every Set*Value call adds its
            ''' option to it, and FindValue reads its current node.
            ''' </summary>
            Private _connection As Object
            Public _sourceName As Object
            Public _lastEntry As Object
            ''' <summary>
            ''' All registered entries in order of registration. Duplicate keys are not rejected.
            ''' </summary>
            Public _entries As List(Of SettingEntry)
            ''' <summary>
            ''' The IniFile opened on iniPath in the constructor.
            ''' </summary>
            Private _writer As Object
            Private Shared _activeBinding As Object

            ''' <summary>
            ''' Initialize runs before any field is set. _sourceName briefly holds StringTable text
            ''' 1470 but is then overwritten, so the menu is titled with the caller's sourceName.
            ''' parentMenu becomes the new menu's SourceName.
            ''' </summary>
            Public Sub New(sourceName As String, parentMenu As Overlay.Menu, Optional iniPath As String = "", Optional showMenu As Boolean = False)
                Initialize()
                _connection = Nothing
                _sourceName = GetString(1470)
                _lastEntry = Nothing
                _entries = New List(Of SettingEntry)
                _writer = Nothing
                _sourceName = sourceName
                _writer = New IniFile(iniPath, "")
                _connection = New Overlay.Menu(DirectCast(_sourceName, String), False, showMenu)
                DirectCast(_connection, Overlay.Menu).SourceName = parentMenu
            End Sub

            ''' <summary>
            ''' Only kinds 5 (Vector2) and 4 (Vector3) get a zero default when value is Nothing. For
            ''' other kinds a Nothing value reaches value.ToString() unless SaveEntry has filled
            ''' entry._value.
            ''' </summary>
            Public Sub SetValue(key As String, label As String, ByRef value As Object, kind As SettingKind)
                Dim entry As New SettingEntry(Me)

                If value Is Nothing Then
                    If kind = CType(5, SettingKind) Then
                        value = New Vector2(0.0F, 0.0F)
                    ElseIf kind = CType(4, SettingKind) Then
                        value = New Vector3(0.0F, 0.0F, 0.0F)
                    End If
                End If

                ' The label goes in _extra and the key in _key, the same layout the other
                ' Set*Value methods use.
                entry._extra = label
                entry._key = key
                entry._value = CopyValue(value)
                entry._kind = kind
                _entries.Add(entry)
                _lastEntry = entry
                ' SaveEntry runs after the entry is registered and before the menu option is
                ' built. The caller's value and the option text are then read back from entry._value,
                ' so both show what SaveEntry left there.
                SaveEntry(entry)
                value = entry._value
                ' The option text is taken from the value SaveEntry left, and the Tag links the
                ' menu item back to this entry so FindValue can match it.
                entry._extraValue = DirectCast(_connection, Overlay.Menu).AddOption(key, label, value.ToString(), -1, False, Nothing)
                DirectCast(entry._extraValue, Overlay.Menu.MenuItem).Tag = entry
            End Sub

            Public Sub SetVector2Value(key As String, label As String, ByRef value As Vector2, kind As SettingKind)
                Dim entry As New SettingEntry(Me)

                If value = New Vector2() Then
                    value = New Vector2(0.0F, 0.0F)
                End If

                entry._extra = label
                entry._key = key
                ' The Vector2 is stored in _position as a Vector3 with Z = 0, the same field the
                ' Vector3 settings use. When it is read back below, only X and Y survive, so any Z
                ' that SaveEntry sets is dropped.
                entry._position = New Vector3(value.X, value.Y, 0.0F)
                entry._kind = kind
                _entries.Add(entry)
                _lastEntry = entry
                SaveEntry(entry)
                value = New Vector2(entry._position.X, entry._position.Y)
                entry._extraValue = DirectCast(_connection, Overlay.Menu).AddOption(key, label, value.ToString(), -1, False, Nothing)
                DirectCast(entry._extraValue, Overlay.Menu.MenuItem).Tag = entry
            End Sub

            ''' <summary>
            ''' Same flow as SetVector2Value, but the full Vector3 goes through _position both ways.
            ''' Unlike SetValue, neither vector method touches _value.
            ''' </summary>
            Public Sub SetVector3Value(key As String, label As String, ByRef value As Vector3, kind As SettingKind)
                Dim entry As New SettingEntry(Me)

                If VectorsEqual(value, New Vector3()) Then
                    value = New Vector3(0.0F, 0.0F, 0.0F)
                End If

                entry._extra = label
                entry._key = key
                entry._position = value
                entry._kind = kind
                _entries.Add(entry)
                _lastEntry = entry
                SaveEntry(entry)
                value = entry._position
                entry._extraValue = DirectCast(_connection, Overlay.Menu).AddOption(key, label, value.ToString(), -1, False, Nothing)
                DirectCast(entry._extraValue, Overlay.Menu.MenuItem).Tag = entry
            End Sub

            ''' <summary>
            ''' Registers the entry as kind 0 and never calls SaveEntry, so the value shown is
            ''' exactly the one passed in. Passing Nothing makes value.ToString() throw
            ''' NullReferenceException.
            ''' </summary>
            Public Sub SetObjectValue(key As String, label As String, Optional value As Object = "")
                Dim entry As New SettingEntry(Me)

                entry._extra = label
                entry._key = key
                entry._value = value
                entry._kind = CType(0, SettingKind)
                _entries.Add(entry)
                _lastEntry = entry
                entry._extraValue = DirectCast(_connection, Overlay.Menu).AddOption(key, label, value.ToString(), -1, False, Nothing)
                DirectCast(entry._extraValue, Overlay.Menu.MenuItem).Tag = entry
            End Sub

            ''' <summary>
            ''' Returns False when GetSettings gives Nothing. Otherwise it reports
            ''' WasRecentlyTriggered from a second GetSettings call.
            ''' </summary>
            Public Function HasCurrentEntry() As Boolean
                If GetSettings() IsNot Nothing Then
                    Return GetSettings().WasRecentlyTriggered()
                End If
                Return False
            End Function

            ''' <summary>
            ''' Matches only the first entry whose key equals the given key and whose object is the
            ''' Tag of the node GetSettingNode returns for this menu. When nothing matches, value is
            ''' left as the caller passed it.
            ''' </summary>
            Public Sub FindValue(ByRef value As Object, key As String)
                For Each entry As SettingEntry In _entries
                    If DirectCast(entry._key, String) = key AndAlso DirectCast(GetSettingNode(_connection), Overlay.Menu.MenuItem).Tag Is entry Then
                        value = CopyValue(entry._value)
                        Return
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Ignores the menu and returns the first entry with the key, in registration order. It
            ''' returns Nothing when there is none, so callers must check before using the result.
            ''' </summary>
            Public Function FindEntry(key As String) As SettingEntry
                For Each entry As SettingEntry In _entries
                    If DirectCast(entry._key, String) = key Then
                        Return entry
                    End If
                Next
                Return Nothing
            End Function

        End Class

    End Class

End Namespace
