' Applies a timed, decaying push to a game entity. Each ImpactPush adds itself to
' NativeBridge._brItems when built, and Update is then called repeatedly. Update pushes the target
' with a force scaled by entity kind, screen-scale gain, mass and a shrinking scale factor. During
' a short window after construction it also starts animation tasks or an effect on peds and
' vehicles. Once the timeout passes or anything throws, _targetBone is set to -1, which stops all
' later work. PropRecord and PedGroup are plain data holders nested in the same partial class.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports DirectShowLib

Namespace Audio
Partial Public Class NativeBridge

    ''' <summary>
    ''' Starts with a zero retry count, not paused, and an empty history list; _owner stays Nothing
    ''' until a caller sets it.
    ''' </summary>
    Public Class PropRecord
        Public _owner As Object
        Public _retryCount As Integer
        Public _isPaused As Boolean
        Public _history As List(Of SavedWeapon)

        Public Sub New()
            _retryCount = 0
            _isPaused = False
            _history = New List(Of SavedWeapon)()
        End Sub

    End Class

    ''' <summary>
    ''' Holds one push. A _targetBone of Nothing (zero) means the push is still live, and -1 means
    ''' it is finished.
    ''' </summary>
    Public Class ImpactPush
        Public _target As Object
        Public _lastUpdate As Date
        Public _velocity As Vector3
        Public _mass As Double
        Public _targetBone As Bone
        Public _angleLimit As Double
        Public _isTracking As Boolean
        Public _isArmed As Boolean
        Public _isActive As Boolean
        Private _gain As Double
        Private _isFirstPass As Boolean
        Public _scale As Double
        Public _decayRate As Double
        Public _timeoutMs As Short
        Private _isLocked As Boolean
        Public _isReady As Boolean
        Public _aimBone As Bone
        Public _hasAim As Boolean
        ''' <summary>
        ''' _lastUpdate is stamped only here, so every timing check in Update measures time since
        ''' construction.
        ''' </summary>
        Sub New(ByVal target As Entity)
            _target = Nothing
            _mass = 1
            _targetBone = Nothing
            _angleLimit = -1
            _isTracking = True
            _isArmed = True
            _isActive = True
            _gain = 1
            _isFirstPass = True
            _scale = 1
            _decayRate = 0.1
            _timeoutMs = 300
            _isLocked = True
            _isReady = True
            _aimBone = Bone.SKEL_Head
            _hasAim = True
            _target = target
            _lastUpdate = Now()
            _isLocked = True
            ' Every new push registers itself; FadeEmitters runs it each tick.
            NativeBridge._brItems.Add(Me)
        End Sub

        ''' <summary>
        ''' Does nothing once _targetBone is no longer Nothing, so a finished push costs one
        ''' comparison per call.
        ''' </summary>
        Public Sub Update()
            Try
                If _targetBone = Nothing Then
                    If _isActive = True Then
                        Try
                            ' The screen-scale gain is read only on the first pass; if that read
                            ' throws, the gain falls back to 1.
                            If _isFirstPass = True Then
                                _isFirstPass = False
                                _gain = GetEntityScreenScale(_target)
                            End If
                        Catch
                            _gain = 1
                        End Try
                    End If

                    ' An _angleLimit of -1 selects a default factor by entity kind: 7 in general,
                    ' 5 for vehicles and 15 for props.
                    Dim forceFactor As Double = _angleLimit
                    If forceFactor = -1 Then
                        forceFactor = 7
                        If IsVehicleEntity(_target) Then
                            forceFactor = 5
                        ElseIf IsPropEntity(_target) Then
                            forceFactor = 15
                        End If
                    End If

                    ' Clamping to 1 keeps the push from being weakened below its base strength.
                    If _scale < 1 Then
                        _scale = 1
                    End If

                    ' The first call always applies force because _isLocked starts True. After
                    ' that, force is applied only while the target moves slower than the force it
                    ' would get. For example, with _velocity length 2, factor 7, mass 1, gain 1
                    ' and scale 1, the threshold is 2*7*10 = 140.
                    Dim needsForce As Boolean = _isLocked
                    If needsForce = False Then
                        Dim vel As Vector3 = CType(_target, Entity).Velocity
                        needsForce = vel.Length() < _velocity.Length() * forceFactor * (_mass * 10) * _gain * _scale
                    End If
                    If needsForce = True Then
                        _isLocked = False
                        Dim offset As Vector3 = Vector3.Zero
                        ' With _hasAim set, the force is applied at a fixed north-east offset
                        ' instead of the entity origin.
                        If _hasAim = True Then
                            offset = Vector3.WorldNorth + Vector3.WorldEast
                        End If
                        CType(_target, Entity).ApplyForce(_velocity * CSng(forceFactor) * CSng(_mass * 10) * CSng(_gain) * CSng(_scale), offset)
                    End If

                    ' The scale shrinks by _decayRate per call and stops at 1. For example, 1.5
                    ' with the default 0.1 reaches 1 after five calls.
                    If _scale > 1 Then
                        _scale = _scale - _decayRate
                        If _scale < 1 Then
                            _scale = 1
                        End If
                    End If

                    Dim currentTime As Date = Now()
                    Dim elapsed As TimeSpan = currentTime.Subtract(_lastUpdate)
                    Dim total As Double = elapsed.TotalMilliseconds
                    ' Both limits are multiplied by _multiplier, so the 300 ms default timeout and
                    ' the 50 ms start window stretch or shrink together.
                    If total <= _timeoutMs * _multiplier Then
                        ' Animations and the effect are started only within the first 50 scaled
                        ' milliseconds, which limits them to the earliest calls.
                        If total < 50 * _multiplier Then
                            If IsPedEntity(_target) Then
                                If _isArmed = True Then
                                    StartAnimationTask(-1, Localization.StringTable.GetString(25452), _target, Localization.StringTable.GetString(25484))
                                End If
                                If _isReady = True Then
                                    ApplyEffect(_target, CInt(_aimBone), Localization.StringTable.GetString(32026), Localization.StringTable.GetString(32076), Vector3.Zero, Vector3.Zero, 1.5, 1)
                                End If
                            ElseIf _isTracking = True Then
                                If IsVehicleEntity(_target) Then
                                    StartAnimationTask(-1, Localization.StringTable.GetString(25408), _target, Localization.StringTable.GetString(25422))
                                End If
                            End If
                        End If
                    Else
                        ' Past the timeout the push marks itself finished.
                        _targetBone = -1
                    End If
                End If
            Catch ex As Exception
                ' Any failure, such as a target that is no longer an Entity, also ends the push,
                ' so it cannot throw on every tick.
                _targetBone = -1
            End Try
        End Sub

    End Class

    Partial Public Class PedGroup
        ''' <summary>
        ''' Fields only; no behaviour for PedGroup is defined here.
        ''' </summary>
        Public Gunner As Object
        Public TargetEntity As Object
        Public Vehicle As Object
        Public MaxAttempts As Integer
        Public Pedestrian As Object
        Public Members As List(Of Ped)
        Private Offset As Vector3
        Private MemberFlags As List(Of Boolean)
        Private Blip As Object
        Private Mode As SpawnMode
        Private LastCheck As Date
        Private MinWaitMs As Short
        Private Chance As Double
        Public LastIndex As Integer
        Public Duration As Integer
        Private ActionStartTime As Date
        Private LastActionTime As Date
        Private DeadlineTime As Date
        Public IsActive As Boolean
        Private Phase As Integer
        Private FormationSlot As Integer
        Public Intensity As Integer
    End Class

End Class
End Namespace
