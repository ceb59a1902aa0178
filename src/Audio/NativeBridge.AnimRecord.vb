' Helper records for NativeBridge that each wrap one game entity and either poll it over time or
' rank it. Entities are held as Object and cast back to Ped or Entity on every use, so a value of
' the wrong type raises InvalidCastException where it is used. The AnimRecord and DamageTier
' constructors add themselves to NativeBridge lists. RagdollHold.Monitor and
' DamageTier.ComputePriority take their record out of a list on failure or death. Monitor,
' CheckGround, CheckSettled and Sweep compare Now against stored timestamps, so they only work
' when called repeatedly.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
Partial Public Class NativeBridge
	Partial Public Class RagdollHold
		''' <summary>
		''' Ped is cast to GTA.Ped or Entity each time it is used, so a value of any other type
		''' throws inside Monitor and ends in the Catch below.
		''' </summary>
		Public Ped As Object
		''' <summary>
		''' StartTime opens the current wait window; it is reset whenever the ped is off ragdoll and
		''' whenever a timeout passes.
		''' </summary>
		Public StartTime As DateTime

		''' <summary>
		''' While the ped stays ragdolled past TimeoutMs, is unattached, and either Completed is set
		''' or IsUnderwaterClear is false, ragdoll is applied again. While the ped is not ragdolled,
		''' only the window restarts.
		''' </summary>
		Public Sub Monitor()
			Try
				If DirectCast(Ped, GTA.Ped).IsRagdoll Then
					Dim current As DateTime = Now
					Dim elapsed As TimeSpan = current.Subtract(StartTime)
					If elapsed.TotalMilliseconds > TimeoutMs Then
						If Completed OrElse Not NativeBridge.IsUnderwaterClear(Ped) Then
							If Not IsEntityAttached(Ped) Then
								' The window restarts before the speed test, so a ped moving too
								' fast waits a whole new TimeoutMs before the next attempt.
								StartTime = GetNow()
								Dim velocity As Vector3 = DirectCast(Ped, Entity).Velocity
								' Velocity (6, 8, 0) has length 10, which is not below 10, so
								' ragdoll is not re-applied.
								If velocity.Length() < 10.0F Then
									' The entity is passed first; the other arguments mix wrapped
									' Integer values with raw 1 and False literals.
									CallNative(Hash.SET_PED_TO_RAGDOLL, New InputArgument() {CType(AsEntityArgument(Ped), InputArgument), CType(AsIntArgument(1), InputArgument), CType(AsIntArgument(1), InputArgument), 1, CType(AsIntArgument(1), InputArgument), 1, False})
								End If
							End If
						End If
					End If
				Else
					' When KeepAlive is False, leaving ragdoll also turns off the ped's ability to
					' ragdoll again.
					If Not KeepAlive Then
						SetCanRagdoll(Ped, False)
					End If
					StartTime = Now
				End If
			Catch ex As Exception
				' Any exception inside Monitor, including a failed cast, removes this record from
				' NativeBridge._cameraRecords.
				NativeBridge._cameraRecords.Remove(Me)
			End Try
		End Sub

		Friend Shared Sub Initialize()
			k.Engine.gbi()
		End Sub

		Friend Shared Function GetNow() As DateTime
			Return Now
		End Function

		Friend Shared Sub SetCanRagdoll(ByVal o As Object, ByVal value As Boolean)
			DirectCast(o, GTA.Ped).CanRagdoll = value
		End Sub

		Friend Shared Function IsEntityAttached(ByVal o As Object) As Boolean
			Return DirectCast(o, Entity).IsAttached()
		End Function

		''' <summary>
		''' The cast to GTA.Ped rejects any entity that is not a ped.
		''' </summary>
		Friend Shared Function AsEntityArgument(ByVal o As Object) As Object
			Return CType(DirectCast(o, GTA.Ped), InputArgument)
		End Function

		Friend Shared Function AsIntArgument(ByVal value As Integer) As Object
			Return CType(value, InputArgument)
		End Function

		Friend Shared Sub CallNative(ByVal nativeHash As Hash, ByVal args As Object)
			GTA.Native.Function.Call(nativeHash, DirectCast(args, InputArgument()))
		End Sub
	End Class

	''' <summary>
	''' Probes below each foot with a short downward raycast. CheckGround latches IsProbing and
	''' CheckSettled latches IsPending, so each reports a contact once until the ray misses again.
	''' </summary>
	Public Class AnimRecord
		Public Owner As Object
		Public IsProbing As Boolean
		Public IsPending As Boolean
		Private _lastProbe As DateTime
		Private _probeStart As DateTime

		Public Sub New(ByVal ped As GTA.Ped)
			k.Engine.gbi()
			Owner = Nothing
			IsProbing = False
			IsPending = False
			Owner = ped
			' A record whose ped is not valid is still constructed but never added to
			' _blockRecords.
			If IsValidEntity(Owner) Then
				NativeBridge._blockRecords.Add(Me)
			End If
		End Sub

		''' <summary>
		''' The ray runs from the left foot straight down and ignores the owner itself. A miss
		''' clears the latch and restarts the 100 ms timer. A hit returns True only once the contact
		''' has lasted over 100 ms since the last miss, and only if the latch is not already set.
		''' </summary>
		Public Function CheckGround() As Boolean
			Dim origin As Vector3 = GetBonePosition(Owner, Bone.SKEL_L_Foot)
			Dim factor As Double = 1.0
			Dim velocity As Vector3 = DirectCast(Owner, Entity).Velocity
			' At rest the ray is 0.155 long. Above speed 4 it is 0.155 × 1.25 = 0.19375, reaching
			' further for a fast-moving ped.
			If velocity.Length() > 4.0F Then
				factor = 1.25
			End If
			Dim result As RaycastResult = Raycast(origin, AddVector(origin, Scale(GetDownVector(), 0.155F) * CSng(factor)), IntersectOptions.Everything, Owner)
			If Not result.DitHitAnything Then
				IsProbing = False
				_lastProbe = Now
				Return False
			End If
			' While latched, further hits return False, so a single contact yields a single True.
			If IsProbing Then
				Return False
			End If
			Dim current As DateTime = GetNow()
			Dim elapsed As TimeSpan = current.Subtract(_lastProbe)
			If elapsed.TotalMilliseconds > 100.0 Then
				_lastProbe = GetNow()
				IsProbing = True
				Return True
			End If
			Return False
		End Function

		''' <summary>
		''' Works the same way as CheckGround but uses the right foot, IsPending and _probeStart, so
		''' the two feet latch independently.
		''' </summary>
		Public Function CheckSettled() As Boolean
			Dim origin As Vector3 = GetBonePosition(Owner, Bone.SKEL_R_Foot)
			Dim factor As Double = 1.0
			Dim velocity As Vector3 = DirectCast(Owner, Entity).Velocity
			If velocity.Length() > 4.0F Then
				factor = 1.25
			End If
			Dim result As RaycastResult = Raycast(origin, AddVector(origin, Scale(Scale(GetDownVector(), 0.155F), CSng(factor))), IntersectOptions.Everything, Owner)
			If Not result.DitHitAnything Then
				IsPending = False
				_probeStart = GetNow()
				Return False
			End If
			If IsPending Then
				Return False
			End If
			Dim current As DateTime = Now
			Dim elapsed As TimeSpan = current.Subtract(_probeStart)
			If elapsed.TotalMilliseconds > 100.0 Then
				_probeStart = GetNow()
				IsPending = True
				Return True
			End If
			Return False
		End Function

		Friend Shared Function IsValidEntity(ByVal o As Object) As Boolean
			Return NativeBridge.IsEntityValid(o)
		End Function

		Friend Shared Function GetBonePosition(ByVal o As Object, ByVal boneId As Bone) As Vector3
			Return DirectCast(o, GTA.Ped).GetBoneCoord(boneId)
		End Function

		Friend Shared Function GetDownVector() As Vector3
			Return Vector3.WorldDown
		End Function

		Friend Shared Function Scale(ByVal vector As Vector3, ByVal factor As Single) As Vector3
			Return vector * factor
		End Function

		Friend Shared Function AddVector(ByVal first As Vector3, ByVal second As Vector3) As Vector3
			Return first + second
		End Function

		Friend Shared Function Raycast(ByVal source As Vector3, ByVal target As Vector3, ByVal options As IntersectOptions, ByVal ignore As Object) As RaycastResult
			Return World.Raycast(source, target, options, DirectCast(ignore, Entity))
		End Function

		Friend Shared Function GetNow() As DateTime
			Return Now
		End Function
	End Class

	Public Class DistanceComparer
		Implements IComparer(Of Entity)

		''' <summary>
		''' ReferencePoint must be set before sorting, since both distances are measured to it.
		''' </summary>
		Public ReferencePoint As Vector3
		Public Reverse As Boolean

		Public Sub New()
			Initialize()
			Reverse = True
		End Sub

		Public Function Compare(ByVal x As Entity, ByVal y As Entity) As Integer Implements IComparer(Of Entity).Compare
			Dim sign As Integer = 1
			If Not Reverse Then
				sign = -1
			End If
			Dim position As Vector3 = GetPosition(x)
			Dim distance As Single = position.DistanceTo(ReferencePoint)
			position = y.Position
			' With Reverse True (the default) the nearer entity sorts first. For example, x at 5
			' and y at 3 returns 1, so x goes after y. False gives farthest first. Equal distances
			' return 0.
			If distance = position.DistanceTo(ReferencePoint) Then Return 0
			If distance > position.DistanceTo(ReferencePoint) Then
				Return sign
			End If
			Return sign * -1
		End Function

		Friend Shared Sub Initialize()
			k.Engine.gbi()
		End Sub

		Friend Shared Function GetPosition(ByVal o As Object) As Vector3
			Return DirectCast(o, Entity).Position
		End Function
	End Class

	Public Class DamageTier
		Public EntityHandle As Integer
		Private _trackedEntity As Object
		Public Rank As Integer

		Public Sub New(ByVal target As Entity)
			k.Engine.gbi()
			_trackedEntity = Nothing
			' DirectCast to GTA.Ped throws for any Entity that is not a ped, even though the
			' parameter type accepts it.
			_trackedEntity = DirectCast(target, GTA.Ped)
			EntityHandle = GetHandle(target)
			' The native returns a Double that is rounded with System.Math.Round (which rounds
			' halves to even, so 2.5 becomes 2) and then converted with CInt.
			Rank = CInt(RoundValue(GTA.Native.Function.Call(Of Double)(CType(&H4700A416E8324EF3UL, Hash), New InputArgument() {CType(AsInputArgument(target), InputArgument)})))
			' Every constructed tier is added to _groupRecords, with no validity check.
			NativeBridge._groupRecords.Add(Me)
		End Sub

		''' <summary>
		''' Maps Rank onto five priority bands. An entity that is invalid or dead is removed from
		''' _groupRecords, but a priority is still returned for this call.
		''' </summary>
		Public Function ComputePriority() As Integer
			If Not IsValidEntity(_trackedEntity) OrElse IsEntityDead(_trackedEntity) Then
				NativeBridge._groupRecords.Remove(Me)
			End If
			' The checks run from the highest threshold down. Rank 2999 fails 5000 and 3000,
			' passes 1000, and returns 3; Rank 499 falls through to 1.
			If Rank >= 5000 Then
				Return 7
			End If
			If Rank >= 3000 Then
				Return 5
			End If
			If Rank >= 1000 Then
				Return 3
			End If
			If Rank >= 500 Then
				Return 2
			End If
			Return 1
		End Function

		Friend Shared Function GetHandle(ByVal o As Object) As Integer
			Return DirectCast(o, Entity).Handle
		End Function

		Friend Shared Function AsInputArgument(ByVal o As Object) As Object
			Return CType(DirectCast(o, Entity), InputArgument)
		End Function

		Friend Shared Function RoundValue(ByVal value As Double) As Double
			Return System.Math.Round(value)
		End Function

		Friend Shared Function IsValidEntity(ByVal o As Object) As Boolean
			Return NativeBridge.IsEntityValid(o)
		End Function

		Friend Shared Function IsEntityDead(ByVal o As Object) As Boolean
			Return DirectCast(o, Entity).IsDead
		End Function
	End Class

	''' <summary>
	''' Pairs an integer slot with an arbitrary tag object.
	''' </summary>
	Public Class CacheEntry
		Public Slot As Integer
		Public Tag As Object

		Public Sub New(ByVal slot As Integer, ByVal tag As Object)
			Initialize()
			Me.Slot = slot
			Me.Tag = tag
		End Sub

		Friend Shared Sub Initialize()
			k.Engine.gbi()
		End Sub
	End Class

	Public Class EntityCleanup
		Private _entity As Object
		Private _timeoutMs As Integer
		Private _lastSeen As DateTime
		Private _lastCheck As DateTime
		Private _keepAlive As Boolean

		Public Sub New(ByVal target As Entity, ByVal timeoutMs As Integer, ByVal keepAlive As Boolean)
			Initialize()
			_entity = Nothing
			_keepAlive = False
			' If the target is invalid, _entity stays Nothing and _timeoutMs stays 0.
			If Not IsValidEntity(target) Then
				Return
			End If
			_entity = target
			_timeoutMs = timeoutMs
			_keepAlive = keepAlive
			_lastCheck = Now
			_lastSeen = Now
		End Sub

		''' <summary>
		''' Throttled by _lastSeen to run at most once per second. _lastCheck is set only in the
		''' constructor, so the timeout counts from construction. Once it passes, a keep-alive
		''' entity is deleted only when off screen; any other entity is marked no longer needed.
		''' </summary>
		Public Sub Sweep()
			Dim current As DateTime = Now
			Dim elapsed As TimeSpan = current.Subtract(_lastSeen)
			If elapsed.TotalMilliseconds > 1000.0 Then
				_lastSeen = Now
				current = Now
				elapsed = current.Subtract(_lastCheck)
				' With timeoutMs 5000, an entity that is still valid is acted on at the first
				' one-second check after five seconds have passed since construction.
				If elapsed.TotalMilliseconds > _timeoutMs Then
					If NativeBridge.IsEntityValid(_entity) Then
						If _keepAlive Then
							' If a keep-alive entity is on screen, it is left alone and rechecked
							' about one second later.
							If Not IsOnScreen(_entity) Then
								DeleteEntity(_entity)
								' After deleting or releasing the entity, Sweep throws an
								' exception whose message comes from the string table, so the
								' caller must handle it.
								Throw New Exception(Localization.StringTable.GetString(24492))
							End If
						Else
							DirectCast(_entity, Entity).MarkAsNoLongerNeeded()
							Throw New Exception(CStr(GetLocalizedText(24492)))
						End If
					End If
				End If
			End If
		End Sub

		Friend Shared Sub Initialize()
			k.Engine.gbi()
		End Sub

		Friend Shared Function IsValidEntity(ByVal o As Object) As Boolean
			Return NativeBridge.IsEntityValid(o)
		End Function

		Friend Shared Function GetLocalizedText(ByVal id As Integer) As Object
			Return Localization.StringTable.GetString(id)
		End Function

		Friend Shared Function IsOnScreen(ByVal o As Object) As Boolean
			Return DirectCast(o, Entity).IsOnScreen
		End Function

		Friend Shared Sub DeleteEntity(ByVal o As Object)
			DirectCast(o, Entity).Delete()
		End Sub
	End Class

	Partial Public Class ChargeAttack
		''' <summary>
		''' None of these fields has an initializer, so each starts at its type's default (False, 0,
		''' Nothing or a zero Vector3) until assigned.
		''' </summary>
		Public Enabled As Boolean
		Public Owner As Object
		Public Target As Object
		Private _cachedTarget As Object
		Public BlendSpeed As Double
		Public MaxSpeed As Double
		Public MinHeight As Double
		Public HeightOffset As Double
		Public SearchRadius As Double
		Public AngleStep As Double
		Public ProbeSpread As Double
		Private _isArmed As Boolean
		Public Weight As Double
		Public Context As Object
		Private _lastPosition As Vector3
		Public DampingFactor As Double
		Public Scale As Double
		Public Priority As Integer
		Public IsFrozen As Boolean
		Private _baseWeight As Double
		Public CreatedAt As DateTime
		Public Duration As Double
		Public Offset As Vector3
		Private _boneIndices As List(Of Integer)
		Public MaxRetries As Integer
		Public BaseCount As Integer
		Public BatchSize As Integer
		Public DecayFactor As Double
		Public Damping As Double
		Public Anchor As Vector3
		Public Delay As Double
		Public AttachBone As Bone
		Public BlendTime As Double
		Private _boneId As Integer
		Public IntervalMs As Integer
		Public Magnitude As Double
		Public IsEnabled As Boolean
		Public IsLocked As Boolean
		Public IsEnabled2 As Boolean
		Public MaxDistance As Double
		Public MinDistance As Double
		Public Duration2 As Double
		Private _flags As Short
		Public IsBlocked As Boolean
		Public AllowRagdoll As Boolean
		Public AllowFall As Boolean
		Public AllowSwim As Boolean
		Public LastCheck As DateTime
		Public CooldownMs As Short
		Private _isDirty As Boolean
		Public IsDirty As Boolean
		Public IsReady As Boolean
		Public Label As Object
		Public Destination As Object
		Public IsHidden As Boolean
		Private _isInitialized As Boolean
		Public CanSpawn As Boolean
		Public Factor As Double
		Public Radius As Double
		Public Height As Double
		Public Friction As Double
		Public Depth As Double
		Public IsSilent As Boolean
		Private HeightOffset2 As Double
		Private _isMoving As Boolean
		Private _isFinished As Boolean
		Private _peakSpeed As Double
		Private _baseHeight As Double
		Public IsAttached4 As Boolean
		Public Direction As Vector3
	End Class
End Class
End Namespace
