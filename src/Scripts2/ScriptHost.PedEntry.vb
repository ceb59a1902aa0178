' Spawns, links and tracks peds for an event pump in a game script. PedEntry.RunPedSequence reuses
' or creates a target ped beside a source ped, sets up both through native calls and registers a
' new entry with the owning pump. PedGuard keeps a main, enemy and decoy ped hidden, visible or
' cleaned up. Most shared helpers take plain Objects and cast them to Entity, Ped, Player or
' InputArgument, so a wrong runtime type fails with a cast exception. PedGuard's constructor
' records a start time and arms the guard, and each later UpdateGuard call checks the elapsed time
' before calling RunSequence.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Localization
Imports Audio

Namespace Scripts2
    Partial Public Class ScriptHost
        Inherits Script

        Partial Public Class ActionSettings
            Partial Public Class EventPump

                Partial Friend Class PedEntry

                    ''' <summary>
                    ''' Works only for the Idle and Partner categories and returns Nothing for any
                    ''' other. It returns TargetPed as a Ped once that ped is valid, and Nothing if
                    ''' it is still invalid after an attempt to create it.
                    ''' </summary>
                    Public Function RunPedSequence() As Ped
                        If Category = EventPump.PedCategory.Idle OrElse Category = EventPump.PedCategory.Partner Then
                            If Not IsValidEntity(TargetPed) Then
                                ' A missing target is replaced by a new ped of the source's own
                                ' model, placed at the point NativeBridge.GetRandomSpawnPoint(15,
                                ' 15, True) returns.
                                TargetPed = CreatePed(CType(SourcePed, Entity).Model, NativeBridge.GetRandomSpawnPoint(15, 15, True))
                                ' Script.Wait(0) yields for one script tick, so the game can
                                ' process the new ped before it is checked below.
                                WaitFrames(0)
                            End If

                            ' Validity is checked again because the creation above may not give a
                            ' usable entity; in that case the method falls through and returns
                            ' Nothing.
                            If NativeBridge.IsEntityValid(TargetPed) Then
                                ' The entry is built now but added to the owner's _pedEntries only
                                ' later, after the Idle branch has had the chance to set its
                                ' Category to Carrying.
                                Dim entry As New PedEntry(CType(TargetPed, Ped), CType(_owner, EventPump))
                                [Function].Call(Of Ped)(CType(16812735942556757402UL, Hash), CType(ToInputArgument(SourcePed), InputArgument), CType(ToInputArgument(TargetPed), InputArgument))
                                ReleaseEntity(TargetPed)
                                ReleaseEntity(SourcePed)
                                CType(TargetPed, Ped).RemoveHelmet(True)
                                SetHelmetState(SourcePed, True)
                                NativeBridge.ApplyEntityEffect(TargetPed, SourcePed, False)

                                ' Only an Idle source becomes Linked and gets the effects and
                                ' attachment. A Partner source keeps its category, and its entry
                                ' keeps whatever category the constructor gave it.
                                If Category = EventPump.PedCategory.Idle Then
                                    Category = EventPump.PedCategory.Linked
                                    TryClaimOwnerHandle(GetEntityHandle(TargetPed), 24817, 20178)
                                    TryClaimOwnerHandle(GetEntityHandle(SourcePed), 58271, 24817)
                                    ' Six effect calls follow in mirrored pairs: each string pair
                                    ' goes to the source with a -90 Y rotation and to the target
                                    ' with +90. Only the middle pair passes 2.0 instead of 1.0 as
                                    ' its first scale value.
                                    NativeBridge.ApplyEffect(SourcePed, 23553, LookupString(47790), StringTable.GetString(47832), New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, -90.0F, 0.0F), 1.0, 1.0)
                                    NativeBridge.ApplyEffect(SourcePed, 23553, LookupString(47860), StringTable.GetString(47886), New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, -90.0F, 0.0F), 2.0, 1.0)
                                    NativeBridge.ApplyEffect(SourcePed, 23553, StringTable.GetString(47918), StringTable.GetString(2956), New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, -90.0F, 0.0F), 1.0, 1.0)
                                    NativeBridge.ApplyEffect(TargetPed, 23553, StringTable.GetString(47790), LookupString(47832), New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, 90.0F, 0.0F), 1.0, 1.0)
                                    NativeBridge.ApplyEffect(TargetPed, 23553, LookupString(47860), StringTable.GetString(47886), New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, 90.0F, 0.0F), 2.0, 1.0)
                                    NativeBridge.ApplyEffect(TargetPed, 23553, StringTable.GetString(47918), LookupString(2956), New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, 90.0F, 0.0F), 1.0, 1.0)
                                    NativeBridge.ApplyEntityEffect(TargetPed, SourcePed, False)
                                    ' The target is attached to the source at bone 0 with a 180
                                    ' degree Z rotation. DetachEntity further down, still in this
                                    ' same call, releases it.
                                    AttachEntity(TargetPed, SourcePed, 0, New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, 0.0F, 180.0F))
                                    entry.Category = EventPump.PedCategory.Carrying
                                End If

                                ' The entry is registered for Idle and Partner alike, so each
                                ' successful call adds one entry to the owner's list.
                                CType(_owner, EventPump)._pedEntries.Add(entry)
                                DetachEntity(TargetPed)
                                ' Both peds get identical settings, including the ActionMode value
                                ' -666 cast from an integer.
                                NativeBridge.ConfigureEntity(TargetPed, -1, -1, CType(-666, NativeBridge.ActionMode), True, True, False)
                                NativeBridge.ConfigureEntity(SourcePed, -1, -1, CType(-666, NativeBridge.ActionMode), True, True, False)
                                ' The same two natives run on both peds before the health change
                                ' and again after it; the second native also takes the string from
                                ' id 47960.
                                CallNative(CType(8823625181532992711UL, Hash), New InputArgument() {CType(ToInputArgument(TargetPed), InputArgument)})
                                CallNative(CType(8823625181532992711UL, Hash), New InputArgument() {CType(ToInputArgument(SourcePed), InputArgument)})
                                [Function].Call(CType(7818360706947881051UL, Hash), CType(ToInputArgument(TargetPed), InputArgument), CType(ToStringArgument(StringTable.GetString(47960)), InputArgument))
                                [Function].Call(CType(7818360706947881051UL, Hash), CType(CType(SourcePed, Ped), InputArgument), CType(ToStringArgument(LookupString(47960)), InputArgument))
                                ' Health is set to -1 on both peds through the Entity.Health
                                ' setter, between the two rounds of native calls.
                                SetHealth(TargetPed, -1)
                                SetHealth(SourcePed, -1)
                                CallNative(CType(8823625181532992711UL, Hash), New InputArgument() {CType(CType(TargetPed, Ped), InputArgument)})
                                [Function].Call(CType(8823625181532992711UL, Hash), CType(ToInputArgument(SourcePed), InputArgument))
                                CallNative(CType(7818360706947881051UL, Hash), New InputArgument() {CType(CType(TargetPed, Ped), InputArgument), CType(ToStringArgument(LookupString(47960)), InputArgument)})
                                CallNative(CType(7818360706947881051UL, Hash), New InputArgument() {CType(ToInputArgument(SourcePed), InputArgument), CType(ToStringArgument(LookupString(47960)), InputArgument)})
                                ' Both peds are passed to TrackEntity with the Short value 10000
                                ' and True, the last step before the target is returned.
                                NativeBridge.TrackEntity(TargetPed, 10000S, True)
                                NativeBridge.TrackEntity(SourcePed, 10000S, True)
                                Return CType(TargetPed, Ped)
                            End If

                            Return Nothing
                        End If

                        Return Nothing
                    End Function

                    Friend Shared Sub ResetSession()
                        k.Bootstrap.gbi()
                    End Sub

                    ''' <summary>
                    ''' This and the small members below wrap one API call each, so callers in the
                    ''' pump can work with Object-typed fields.
                    ''' </summary>
                    Friend Shared Function IsValidEntity(o As Object) As Boolean
                        Return NativeBridge.IsEntityValid(o)
                    End Function

                    Friend Shared Function GetLocalPlayer() As Object
                        Return Game.Player
                    End Function

                    Friend Shared Function GetPlayerCharacter(o As Object) As Object
                        Return CType(o, Player).Character
                    End Function

                    Friend Shared Function IsSameEntity(o As Object, other As Object) As Boolean
                        Return NativeBridge.IsSameEntity(o, other)
                    End Function

                    Friend Shared Sub DeleteEntity(o As Object)
                        CType(o, Entity).Delete()
                    End Sub

                    Friend Shared Function GetEntityHandle(o As Object) As Integer
                        Return CType(o, Entity).Handle
                    End Function

                    Friend Shared Function CreatePed(model As Model, position As Vector3) As Object
                        Return World.CreatePed(model, position)
                    End Function

                    Friend Shared Sub WaitFrames(milliseconds As Integer)
                        Script.Wait(milliseconds)
                    End Sub

                    ''' <summary>
                    ''' The double cast means o must be a Ped; any other entity type throws
                    ''' InvalidCastException.
                    ''' </summary>
                    Friend Shared Function ToInputArgument(o As Object) As Object
                        Return CType(CType(o, Ped), InputArgument)
                    End Function

                    Friend Shared Sub ReleaseEntity(o As Object)
                        NativeBridge.ResetPedState3(o)
                    End Sub

                    ''' <summary>
                    ''' The flag is passed straight to Ped.RemoveHelmet, so True and False differ
                    ''' only in how that call removes the helmet.
                    ''' </summary>
                    Friend Shared Sub SetHelmetState(o As Object, instantly As Boolean)
                        CType(o, Ped).RemoveHelmet(instantly)
                    End Sub

                    Friend Shared Function LookupString(id As Integer) As Object
                        Return StringTable.GetString(id)
                    End Function

                    Friend Shared Sub AttachEntity(o As Object, target As Object, bone As Integer, position As Vector3, rotation As Vector3)
                        CType(o, Entity).AttachTo(CType(target, Entity), bone, position, rotation)
                    End Sub

                    Friend Shared Sub DetachEntity(o As Object)
                        CType(o, Entity).Detach()
                    End Sub

                    ''' <summary>
                    ''' arguments must be an InputArgument array at runtime; the Object parameter
                    ''' only lets callers pass it without a cast.
                    ''' </summary>
                    Friend Shared Sub CallNative(hash As Hash, arguments As Object)
                        [Function].Call(hash, CType(arguments, InputArgument()))
                    End Sub

                    ''' <summary>
                    ''' DirectCast requires o to already be a String, which holds for the Object
                    ''' values LookupString returns from StringTable.GetString.
                    ''' </summary>
                    Friend Shared Function ToStringArgument(o As Object) As Object
                        Return CType(DirectCast(o, String), InputArgument)
                    End Function

                    Friend Shared Sub SetHealth(o As Object, value As Integer)
                        CType(o, Entity).Health = value
                    End Sub

                End Class

                Partial Public Class PedGuard

                    ''' <summary>
                    ''' Holds the EventPump passed to the constructor.
                    ''' </summary>
                    Private _cachedTarget As Object
                    Public _leaderPed As Object
                    Public _mainPed As Object
                    Public _decoyPed As Object
                    ''' <summary>
                    ''' Set True by the constructor; UpdateGuard reads it to decide whether the
                    ''' timed RunSequence call may happen.
                    ''' </summary>
                    Private _isArmed As Boolean
                    ''' <summary>
                    ''' Start of the 50 ms delay that UpdateGuard measures before calling
                    ''' RunSequence.
                    ''' </summary>
                    Private _startTime As System.DateTime
                    Public IsActive As Boolean
                    Public _enemyPed As Object
                    Public OffsetPosition As Vector3
                    Public OffsetRotation As Vector3

                    ''' <summary>
                    ''' The ped is both the main and the leader ped until the caller sets another
                    ''' leader. The guard is armed, so UpdateGuard runs RunSequence once 50 ms
                    ''' have passed.
                    ''' </summary>
                    Public Sub New(ped As Ped, owner As EventPump)
                        ' ResetState runs first, so the owner, peds, start time and armed flag set
                        ' below are the values that stay.
                        ResetState()
                        _cachedTarget = owner
                        _mainPed = ped
                        _leaderPed = ped
                        _startTime = GetNow()
                        _isArmed = True
                    End Sub

                    ''' <summary>
                    ''' Each ped is handled in its own Try block with an empty Catch, so a failure
                    ''' on one ped is swallowed and the remaining peds are still handled. The main
                    ''' and enemy peds are deleted only when they are not the local player's
                    ''' character, while the decoy is deleted with no such check.
                    ''' </summary>
                    Public Sub RunCombatLoop()
                        Try
                            If IsValidEntity(_mainPed) Then
                                If Not CompareEntities(_mainPed, GetCharacter(GetPlayer())) Then
                                    CType(_mainPed, Entity).Delete()
                                End If
                            End If
                        Catch ex As Exception
                        End Try

                        Try
                            If NativeBridge.IsEntityValid(_enemyPed) Then
                                If Not CompareEntities(_enemyPed, GetCharacter(GetPlayer())) Then
                                    DeleteEntity(_enemyPed)
                                End If
                            End If
                        Catch ex As Exception
                        End Try

                        Try
                            If IsValidEntity(_decoyPed) Then
                                CType(_decoyPed, Entity).Delete()
                            End If
                        Catch ex As Exception
                        End Try
                    End Sub

                    ''' <summary>
                    ''' Invalid peds are skipped. The main ped dies through the KillPed helper, the
                    ''' enemy through Ped.Kill.
                    ''' </summary>
                    Public Sub KillPartner()
                        If IsValidEntity(_mainPed) Then
                            KillPed(_mainPed)
                        End If
                        If IsValidEntity(_enemyPed) Then
                            CType(_enemyPed, Ped).Kill()
                        End If
                    End Sub

                    ''' <summary>
                    ''' Nothing happens unless the main ped is valid. If the decoy is valid it is
                    ''' hidden and given alpha 0, and the enemy is left alone; the enemy gets this
                    ''' treatment only when there is no valid decoy.
                    ''' </summary>
                    Public Sub UpdateGuard()
                        If IsValidEntity(_mainPed) Then
                            If NativeBridge.IsEntityValid(_decoyPed) Then
                                If GetVisible(_decoyPed) Then
                                    SetVisible(_decoyPed, False)
                                End If
                                SetAlpha(_decoyPed, 0)
                            ElseIf NativeBridge.IsEntityValid(_enemyPed) Then
                                If GetVisible(_enemyPed) Then
                                    SetVisible(_enemyPed, False)
                                End If
                                SetAlpha(_enemyPed, 0)
                            End If

                            ' The main ped is made visible on every update, in contrast to the
                            ' decoy or enemy hidden above.
                            If Not GetVisible(_mainPed) Then
                                SetVisible(_mainPed, True)
                            End If

                            ReleaseEntity(_mainPed)

                            ' When this check with 1.0 succeeds, the main ped runs the task at
                            ' 0.5, the scaled value is set to 0.0 and the ped is killed if still
                            ' alive. Otherwise the modifier is applied with 20.0 and collision
                            ' mode 10.
                            If NativeBridge.IsPedModelAttached(_mainPed, ToHash(48046), ToHash(48118), 1.0) Then
                                RunTask(_mainPed, ToHash(48046), ToHash(48118), 0.5)
                                NativeBridge.SetScaledValue(_mainPed, ToHash(48046), ToHash(48118), 0.0)
                                If CType(_mainPed, Entity).IsAlive Then
                                    KillPed(_mainPed)
                                End If
                            Else
                                NativeBridge.ApplyPedModifier(_mainPed, ToHash(48046), ToHash(48118), 20.0, CType(10, NativeBridge.CollisionMode), False, 1.0, 0.5, True)
                            End If

                            ' The main ped gets this native and then SetBlockEvents on every
                            ' update. The enemy, if valid, gets the same native and
                            ' BlockPermanentEvents below.
                            [Function].Call(CType(13312289524232936207UL, Hash), CType(PedToArgument(_mainPed), InputArgument))
                            SetBlockEvents(_mainPed, True)

                            If IsValidEntity(_enemyPed) Then
                                CallNative(CType(13312289524232936207UL, Hash), New InputArgument() {CType(CType(_enemyPed, Ped), InputArgument)})
                                CType(_enemyPed, Ped).BlockPermanentEvents = True
                            End If

                            If _isArmed Then
                                Dim currentTime As System.DateTime = GetNow()
                                Dim elapsed As System.TimeSpan = currentTime.Subtract(_startTime)
                                ' The call needs strictly more than 50 ms: at 50.0 ms nothing
                                ' happens, at 50.1 ms RunSequence(False) runs. This method never
                                ' clears _isArmed, so later calls with a valid main ped keep
                                ' calling RunSequence unless other code resets the flag.
                                If Not (elapsed.TotalMilliseconds <= 50.0) Then
                                    RunSequence(False)
                                End If
                            End If
                        End If
                    End Sub

                End Class

            End Class
        End Class
    End Class
End Namespace
