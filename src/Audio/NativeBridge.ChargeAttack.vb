' Holds the state of one attack bound to a ped. The constructor fills its fields with defaults,
' binds the ped as Owner, runs a native check on an id taken from the entity, and adds the
' instance to NativeBridge._lights. Update retargets an existing attack at a new context entity
' and anchor. It clears the bone list and run flags and pushes the owner toward the context.
' CheckState reports when _flags reaches 2. SetLabel and GetLabel store and read a label through
' the CrowdProfile held in _cachedTarget.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
Partial Public Class NativeBridge
    Partial Public Class ChargeAttack
        ''' <summary>
        ''' Set once in the constructor from GetForwardVector; neither Update nor reset changes it.
        ''' </summary>
        Public Forward As Vector3

        ''' <summary>
        ''' The defaults are assigned before Owner is set to ped, so the native calls at the end run
        ''' only after they are in place. An invalid ped leaves _boneId at -1 and skips both calls.
        ''' </summary>
        Sub New(ByVal ped As Ped)
            ResetState()
            Enabled = False
            Owner = Nothing
            BlendSpeed = 0
            MaxSpeed = 0.15
            MinHeight = 0.25
            HeightOffset = 0.255
            SearchRadius = 0.01
            AngleStep = 0.017
            ProbeSpread = 0.1
            _isArmed = False
            Weight = 0.6
            Context = Nothing
            DampingFactor = 8
            Scale = 1.1
            Priority = 0
            IsFrozen = False
            _baseWeight = 1
            Duration = 1
            Forward = GetForwardVector()
            _boneIndices = New List(Of Integer)
            MaxRetries = 3000
            BaseCount = 150
            BatchSize = 25
            DecayFactor = 1
            Damping = 1
            Delay = 0
            AttachBone = Bone.SKEL_R_Hand
            BlendTime = 1
            _boneId = -1
            IntervalMs = 1000
            Magnitude = 1
            IsEnabled = True
            IsLocked = True
            IsEnabled2 = True
            MaxDistance = 1
            MinDistance = 0.1
            Duration2 = 2
            _flags = 1
            IsBlocked = False
            AllowRagdoll = True
            AllowFall = False
            AllowSwim = True
            CooldownMs = 1000
            _isDirty = False
            IsDirty = False
            IsReady = True
            Label = ""
            Destination = ""
            IsHidden = True
            _isInitialized = False
            CanSpawn = False
            Factor = 0.5
            Radius = 1
            Height = 1
            Friction = 1
            Depth = 1
            IsSilent = False
            HeightOffset2 = 1
            _isMoving = False
            _isFinished = False
            _peakSpeed = 1
            _baseHeight = 1
            IsAttached4 = False
            Direction = New Vector3()
            Owner = ped
            If NativeBridge.IsEntityValid(Owner) Then
                _boneId = NativeBridge.GetEntityValue(GetLocalizedText(32284))
                ' The second native, with the id, 31 and False, is invoked only when this query
                ' returns False.
                If Not [Function].Call(Of Boolean)(CType(3955096325251305710UL, Hash), New InputArgument() {ToIntArgument(_boneId)}) Then
                    InvokeNative(CType(6071771004139350467UL, Hash), New InputArgument() {ToIntArgument(_boneId), 31, ToBoolArgument(False)})
                End If
            End If
            ' Every new attack registers itself; FadeEmitters runs it each tick.
            NativeBridge._lights.Add(Me)
        End Sub

        ''' <summary>
        ''' Clears the run flags and re-enables the attack. It keeps Owner, Anchor and the tuning
        ''' values, unlike Update, which also rebinds the owner and context.
        ''' </summary>
        Public Sub reset()
            IsFrozen = False
            Enabled = True
            Context = Nothing
            _flags = 1
            IsBlocked = False
            AllowFall = False
            IsDirty = False
            _isFinished = False
            _isArmed = False
            _isInitialized = False
            CanSpawn = False
        End Sub

        ''' <summary>
        ''' GetLabel reads ScriptName back from this CrowdProfile, so the label it returns is the
        ''' one given here.
        ''' </summary>
        Public Sub SetLabel(ByVal paramPedTypeDefault As String)
            _cachedTarget = New CrowdProfile(paramPedTypeDefault, True)
            CheckRequirement(_cachedTarget)
        End Sub


        Public Function GetLabel() As String
            Return CType(_cachedTarget, CrowdProfile).ScriptName
        End Function


        Public Sub Update(ByVal vehicleProp As Entity, ByVal positionParam As Vector3, ByVal primaryPed As Ped, Optional ByVal velocity As Double = 1)
            Dim offset As Vector3
            Owner = primaryPed
            _isMoving = True
            Magnitude = 1
            Direction = New Vector3()
            HeightOffset2 = velocity
            Context = vehicleProp
            IsFrozen = False
            Enabled = True
            ' Emptying the bone list keeps indices from a previous run from carrying into this
            ' one.
            ClearIdList(_boneIndices)
            NativeBridge.TrackPed(Owner, 5000, False, True)
            If AllowSwim Then
                ClearTasksImmediately(GetPedTask(Owner))
            End If
            ResetEntity(Owner)
            If IsEligiblePed(Context) Then
                _lastPosition = GetEntityPosition(Context)
            End If
            If IsEligiblePed(Context) Then
                ' For example, a context at (10,5,3) and an owner at (4,1,0) give an offset of
                ' (6,4,0) once Z is zeroed. With the default Radius of 1, that is also the
                ' velocity set on the owner.
                offset = SubtractVector(_lastPosition, GetEntityPosition(Owner))
                offset.Z = 0
                SetEntityVelocity(Owner, ScaleVector(offset, CSng(Radius)))
            Else
                ' A context that fails IsEligiblePed is dropped, so no velocity is applied and
                ' Context is Nothing after Update.
                Context = Nothing
            End If
            Anchor = positionParam
            _flags = 1
            IsBlocked = False
            AllowRagdoll = True
            AllowFall = False
            _isDirty = True
            IsDirty = False
            ' Backdating by CooldownMs makes LastCheck read as one full cooldown old (1000 ms by
            ' default) as soon as Update returns.
            LastCheck = DateAndTime.Now.Subtract(New TimeSpan(0, 0, 0, 0, CooldownMs))
            _isFinished = False
            _isArmed = False
            _isInitialized = False
            CanSpawn = False
            CreatedAt = GetCurrentTime()
        End Sub

        ''' <summary>
        ''' Update and reset both set _flags to 1, so this returns False until other code sets it to
        ''' 2. A True result also stamps LastCheck with the current time.
        ''' </summary>
        Public Function CheckState() As Boolean
            If _flags = 2 Then
                LastCheck = GetCurrentTime()
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Only overwrites _peakSpeed, which the constructor starts at 1.
        ''' </summary>
        Public Sub SetSpeedLimit(ByVal value As Double)
            _peakSpeed = value
        End Sub

        ''' <summary>
        ''' Only overwrites _baseHeight, which the constructor starts at 1.
        ''' </summary>
        Public Sub SetTurnLimit(ByVal value As Double)
            _baseHeight = value
        End Sub
    End Class
End Class
End Namespace
