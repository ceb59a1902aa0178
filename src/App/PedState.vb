' Tracks per-ped state for a companion and handles its falls and landings. The constructor records
' the ped, whether it is the player's character, and fixed movement clamps. The timestamp fields
' feed 200 ms flags in UpdateTimerFlags. ProcessImpact probes below the ped, decides whether it is
' airborne or near ground, keeps or restarts the animation named by _animDict and _animName, and
' damps or pushes vertical velocity. UpdateFade clears _isSuppressed and, unless HasFailed or
' IsActive2 stops it, starts a phase whose Radius and DelayMs scale with the lowest vertical speed
' held in Altitude.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace App
    Partial Public Class CompanionScript
        Inherits Script

        Partial Private Class PedState
            ''' <summary>
            ''' Holds the wrapped ped as Object, so each use casts it to Entity or Ped to reach
            ''' members.
            ''' </summary>
            Public Target As Object
            Public IsActive As Boolean
            Private _cachedEntity As Object
            ''' <summary>
            ''' Above 30 it widens ProcessImpact's landing drop limit from 4 to 6.
            ''' </summary>
            Private _fallDistance As Double
            Private LastUpdate As Date
            Public IsActive2 As Boolean
            Public LastSeenTime As Date
            Public DespawnTime As Date
            Public LastHitTime As Date
            Public LastBounceTime As Date
            Public LastRollTime As Date
            Public CooldownEnd As Date
            ''' <summary>
            ''' UpdateTimerFlags sets these six flags, each true for 200 ms after its matching
            ''' timestamp field.
            ''' </summary>
            Private HasPrevious, Braking As Boolean
            Private IsPaused, IsLocked, Airborne, IsRecovering As Boolean
            Private _lastProbeTime As Date
            Private _isSuppressed As Boolean
            Private _lastCheckTime As Date
            Private _hasLineOfSight As Boolean
            ''' <summary>
            ''' Holds the lowest vertical speed seen while descending and is reset to 0 on
            ''' suppression. It is never positive, because it starts at 0 and only takes 0 or a
            ''' lower speedZ.
            ''' </summary>
            Private Altitude As Double
            Private _animName, _animDict As Object
            Private _ammo As Double
            Private _lastStartTime As Date
            ''' <summary>
            ''' Seconds after _lastStartTime during which ProcessImpact skips its nearby-entity
            ''' pass.
            ''' </summary>
            Private _settleSeconds As Byte
            Private _aimYaw As Double
            ''' <summary>
            ''' Length of the downward capsule cast that ends the descent on contact.
            ''' </summary>
            Private RayLength As Double
            Private _cooldownStart As Date
            Private _fireTime As Date
            ''' <summary>
            ''' UpdateFade sets Phase, StartTime, DelayMs and Radius together.
            ''' </summary>
            Private Phase As Byte
            Private StartTime As Date
            Private DelayMs As Short
            Private Radius As Double
            Public Grounded As Boolean

            ''' <summary>
            ''' Wraps ped, which wears outfit. Only the player's own ped is the active one, and
            ''' the settings panel is the script's own.
            ''' </summary>
            Public Sub New(ped As Ped, outfit As PedOutfits.OutfitLibrary.OutfitEntry)
                Target = ped
                ' True only when the wrapped ped is the player's current character.
                IsActive = Audio.NativeBridge.IsSameEntity(ped, Game.Player.Character)
                Config = New PedConfig(outfit)
                Entities = New List(Of Entity)
                Target2 = New Scripts.PedInteraction(ped)
                Anchor2 = _hud
                _cachedEntity = _hud
                EntityHandle = -1
                ' The project's choice: the clamps of the worn ped's speed, side step and lift, and its looped run clip.
                MaxMomentum = 10.0
                MinMomentum = -5.0
                MaxTilt = 10.0
                MaxBank = 10.0
                Anchor = "move_m@jog@"
                Bone = "run"
            End Sub

            Private Sub UpdateTimerFlags()
                ' For example, a LastHitTime 150 ms old sets IsPaused, and one 250 ms old clears
                ' it. A timestamp in the future gives a negative span, so its flag is also true.
                HasPrevious = (GetNow() - LastSeenTime).TotalMilliseconds < 200
                Braking = (GetNow() - DespawnTime).TotalMilliseconds < 200
                IsPaused = (GetNow() - LastHitTime).TotalMilliseconds < 200
                IsLocked = (GetNow() - LastBounceTime).TotalMilliseconds < 200
                Airborne = (GetNow() - LastRollTime).TotalMilliseconds < 200
                IsRecovering = (GetNow() - CooldownEnd).TotalMilliseconds < 200
                ' Behaviour and motion updates run only while IsActive2 is set and LastUpdate is
                ' at least 200 ms old.
                If Not IsActive2 Then
                    Exit Sub
                End If
                If (GetNow() - LastUpdate).TotalMilliseconds < 200 Then Exit Sub
                UpdateBehaviour()
                UpdateMotion()
            End Sub

            Public Function CheckTargetVisible() As Boolean
                Dim now As Date = GetNow()
                Dim timespan As TimeSpan = now.Subtract(_lastProbeTime)
                ' Within 2000 ms of the last probe the answer is the ped's ragdoll state. An older
                ' probe always reports false.
                If timespan.TotalMilliseconds < 2000 Then
                    Return IsRagdoll(Target)
                End If
                Return False
            End Function

            Private Function IsSettling() As Boolean
                Dim now As Date = GetNow()
                Dim timespan As TimeSpan = now.Subtract(_fireTime)
                ' True for 150 ms after ProcessImpact stamps _fireTime at the end of a full pass.
                Return timespan.TotalMilliseconds < 150
            End Function

            Private Sub ProcessImpact()
                Dim rc As RaycastResult
                Dim airborneNow As Boolean
                Dim dropLimit As Integer
                Dim current As Date
                Dim elapsed As TimeSpan
                Dim entities() As Entity
                Dim index As Integer
                Dim hitEnt As Entity
                Dim speedZ As Double
                Dim nearGround, falling As Boolean

                current = Now
                elapsed = current.Subtract(LastUpdate)
                ' The whole pass is skipped while LastUpdate is under 200 ms old.
                If elapsed.TotalMilliseconds < 200 Then Exit Sub

                ' A straight ray runs 30 units along world down from the ped and ignores the ped
                ' itself. Its hit point decides whether ground is close.
                rc = Raycast(CType(Target, GTA.Entity).Position, AddVector(GetPosition(Target), ScaleVector(GetWorldDown(), 30)), IntersectOptions.Everything, Target)
                ' The ped counts as airborne if in air, falling, or moving vertically faster than
                ' 1 unit/s either way. Falling needs a downward speed beyond 2.
                airborneNow = IsInAir(Target) OrElse IsFalling(Target) OrElse System.Math.Abs(GetVelocity(Target).Z) > 1
                falling = GetVelocity(Target).Z < -2
                dropLimit = 4
                If _fallDistance > 30 Then
                    dropLimit = 6
                End If

                If airborneNow OrElse falling Then
                    ' For example, with the ped at Z 105 and a hit at Z 102, the gap of 3 is under
                    ' 4, so the ped is near ground. A gap of 5 falls back to the ledge test, where
                    ' an unreachable ledge also counts as near ground.
                    nearGround = rc.DitHitAnything AndAlso GetPosition(Target).Z - rc.HitCoords.Z < dropLimit
                    If Not nearGround Then
                        nearGround = Not Audio.NativeBridge.IsLedgeReachable(Target, dropLimit, IntersectOptions.Everything, 0.5)
                    End If
                    ' Near ground clears both airborne flags for the rest of the pass, so the
                    ' later airborne branch is skipped, and UpdateFade ends any suppression.
                    If nearGround Then
                        airborneNow = False
                        falling = False
                        UpdateFade()
                    End If
                End If

                current = GetNow()
                elapsed = current.Subtract(_lastStartTime)
                ' Runs once more than _settleSeconds have passed and the current menu page yields
                ' a value for the setting. Each valid, non-burning, non-player entity within 10000
                ' of the camera is attached to the player's ped. The Try lets one failing entity
                ' leave the loop running.
                If Not (elapsed.TotalSeconds <= _settleSeconds) Then
                    If GetConfigValue(CType(CompanionScript.Context, Overlay.Menu)._currentPage, GetString(1004)) IsNot Nothing Then
                        entities = CType(GetNearbyEntities(GetCameraPosition(), 10000), GTA.Entity())
                        For index = 0 To entities.Length - 1
                            hitEnt = entities(index)
                            Try
                                If IsEntityValid(hitEnt) Then
                                    If Not hitEnt.IsOnFire Then
                                        If Not Audio.NativeBridge.IsSameEntity(hitEnt, CType(GetPlayer(), GTA.Player).Character) Then
                                            AttachTo2(hitEnt, GetPlayerPed(GetPlayer()), 0, New Vector3(15, 10, 225), Vector3.Zero)
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End If

                ' If the ped is still airborne and CheckTargetVisible holds, the fade restores it.
                ' Otherwise the ped is marked suppressed and Altitude restarts from 0.
                If airborneNow OrElse falling Then
                    If CheckTargetVisible() Then
                        UpdateFade()
                    Else
                        _isSuppressed = True
                        Altitude = 0
                    End If
                End If

                current = GetNow()
                elapsed = current.Subtract(_cooldownStart)
                ' Once 5 s have passed since _cooldownStart, every later pass turns the overlay
                ' flag on.
                If elapsed.TotalSeconds > 5 Then
                    CType(_cachedEntity, Scripts2.ScriptHost.ActionSettings).ShowOverlay = True
                End If

                ' When the ped is neither suppressed nor holding line of sight, the pass only
                ' re-plays an attached animation, or stops when no animation name is set.
                If Not _isSuppressed Then
                    If Not _hasLineOfSight Then
                        If CStr(_animName) = "" Then
                            Exit Sub
                        End If
                        If Audio.NativeBridge.IsPedModelAttached(Target, _animDict, _animName, 1) Then
                            Audio.NativeBridge.PlayEntityAnimation(Target, _animDict, _animName, 2)
                        End If
                        Exit Sub
                    End If
                End If

                ' On failure both flags are cleared and the pass ends, calling UpdateMovement only
                ' while IsActive2 is off.
                If HasFailed() Then
                    If Not IsActive2 Then
                        UpdateMovement()
                    End If
                    _isSuppressed = False
                    _hasLineOfSight = False
                    Exit Sub
                End If

                If IsActive2 Then
                    Exit Sub
                End If

                ' A ped that is neither the player's character nor Grounded is released at once.
                If Not IsActive AndAlso Not Grounded Then
                    _isSuppressed = False
                    _hasLineOfSight = False
                    UpdateFade()
                    Exit Sub
                End If

                If CType(Target, GTA.Ped).IsRagdoll Then
                    _isSuppressed = False
                    UpdateFade()
                End If

                If CompareStrings(_animName, "", False) <> 0 Then
                    If Audio.NativeBridge.IsPedModelAttached(Target, _animDict, _animName, 1) Then
                        ' With the animation attached, a measured value past _ammo resets timing
                        ' to 0.01 and re-runs the action up to _ammo. Without it, tracking starts,
                        ' _lastCheckTime is stamped, and the modifier is applied with half of
                        ' _ammo.
                        If Not (MeasureValue(Target, _animDict, _animName) <= _ammo) Then
                            InvokeTimedAction(Target, _animDict, _animName, 0.01)
                            RunScheduledAction(Target, _animDict, _animName, _ammo)
                        End If
                    Else
                        StartTracking()
                        _lastCheckTime = GetNow()
                        Audio.NativeBridge.ApplyPedModifier(Target, _animDict, _animName, 16, Audio.NativeBridge.CollisionMode.Disabled, False, 1, _ammo * 0.5, True)
                    End If
                End If

                ' A 0.2-radius capsule is cast RayLength units down and excludes the ped.
                rc = CapsuleCastExcludingEntity(CType(Target, GTA.Entity).Position, AddVector(GetPosition(Target), ScaleVector(GetWorldDown(), CSng(RayLength))), 0.2F, IntersectOptions.Everything, Target)
                speedZ = CType(Target, GTA.Entity).Velocity.Z

                ' Rising or level motion keeps _lastCheckTime fresh only while _hasLineOfSight
                ' holds. Descending always refreshes it, and line of sight survives only above -1,
                ' so -0.5 keeps it and -1.5 clears it.
                If speedZ >= 0 Then
                    If _hasLineOfSight Then
                        _lastCheckTime = GetNow()
                    End If
                Else
                    If _hasLineOfSight Then
                        _hasLineOfSight = speedZ > -1
                    End If
                    _lastCheckTime = Now
                End If

                If Not (speedZ >= Altitude) Then
                    Altitude = speedZ
                End If

                ' A capsule hit, or 500 ms without a refresh, ends the descent: velocity is zeroed
                ' and the fade runs.
                If rc.DitHitAnything OrElse GetNow().Subtract(_lastCheckTime).TotalMilliseconds > 500 Then
                    _hasLineOfSight = False
                    CType(Target, GTA.Entity).Velocity = ZeroVector()
                    UpdateFade()
                End If

                ' Vertical speed above _aimYaw gets a downward force.
                If Not (speedZ <= _aimYaw) Then
                    ApplyEntityForce(Target, GetWorldDown())
                End If

                _fireTime = GetNow()
            End Sub

            Private Sub UpdateFade()
                ' Only the first call after suppression acts, because the flag is cleared straight
                ' after.
                If Not _isSuppressed Then
                    Exit Sub
                End If
                _isSuppressed = False
                If CompareStrings(_animName, "", False) <> 0 Then
                    Audio.NativeBridge.PlayEntityAnimation(Target, _animDict, _animName, 2)
                End If
                If HasFailed() Then
                    Exit Sub
                End If
                If IsActive2 Then
                    Exit Sub
                End If
                Phase = 1
                ' Altitude -30 gives Radius 0.5 and DelayMs 250. At -60 or lower Radius caps at 1
                ' and DelayMs at 500. Altitude 0 gives no delay.
                Radius = System.Math.Min(1, Altitude / -60)
                DelayMs = CShort(500 * Radius)
                StartTime = Now
            End Sub

        End Class

    End Class
End Namespace
